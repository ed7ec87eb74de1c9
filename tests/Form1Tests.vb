''' <summary>
''' Drives Form1 as the program starts it: My.MyApplication names it the main form, it is shown
''' with its cal\ art, keys are clicked through their labels and typing goes through its KeyPress.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Private ReadOnly form As Form1

    Public Sub New()
        ' Form1 loads cal\ from the current directory: the build output, as when started by hand.
        Environment.CurrentDirectory = IO.Path.GetDirectoryName(GetType(Form1).Assembly.Location)
        Dim app = Activator.CreateInstance(GetType(Form1).Assembly.GetType("Calculator.My.MyApplication"))
        app.GetType().GetMethod("OnCreateMainForm", Hidden).Invoke(app, Nothing)
        form = app.GetType().GetProperty("MainForm", Hidden).GetValue(app)
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    Private Function Field(name As String) As Object
        Return GetType(Form1).GetField(name, Hidden).GetValue(form)
    End Function

    Private Function Keys() As IEnumerable(Of Label)
        Return CType(Field("pnlBtn"), Panel).Controls.OfType(Of Label)()
    End Function

    Private Function Key(caption As String) As Label
        Return Keys().Single(Function(k) k.Text = caption)
    End Function

    Private Shared Sub Raise(target As Control, handler As String, e As EventArgs)
        GetType(Control).GetMethod(handler, Hidden).Invoke(target, {e})
    End Sub

    ''' <summary>Clicks the keys with these captions, split by spaces, and returns the entry.</summary>
    Private Function Click(captions As String) As String
        For Each caption In captions.Split(" "c)
            Raise(Key(caption), "OnClick", EventArgs.Empty)
        Next
        Return Entry
    End Function

    Private ReadOnly Property Entry As String
        Get
            Return Field("lblEnterNum").Text
        End Get
    End Property

    Private ReadOnly Property History As String
        Get
            Return Field("lblShowNum").Text
        End Get
    End Property

    <Fact>
    Public Sub StartShowsKeypadAndZero()
        Assert.Equal("Calculator", form.Text)
        Assert.Equal(28, Keys().Select(Function(k) k.Location).Distinct().Count())
        Assert.Equal(New Size(34, 59), Key("=").Size)
        Assert.Equal("0", Entry)
        ' Mono's Label draws no line taller than itself: the entry must hold its font's line.
        Dim entryLabel As Label = Field("lblEnterNum")
        Assert.InRange(entryLabel.Font.Height, 1, entryLabel.Height)
    End Sub

    <Fact>
    Public Sub DigitsAndOnePointMakeANumber()
        Assert.Equal("7", Click("0 7"))
        Assert.Equal("0.52", Click("C 0 . 5 . 2"))
    End Sub

    <Fact>
    Public Sub OperatorsEvaluateLeftToRight()
        Click("2 + 3 *")
        Assert.Equal("2 + 3 *", History.Trim())
        Assert.Equal("20", Click("4 ="))
        Assert.Equal("", History)
        Assert.Equal("-14", Click("C 9 - 2 3 ="))
        Assert.Equal("5", Click("C 2 + + 3 ="))
        ' A lone "0" is an operand like any other, for "=" and for the next operator.
        Assert.Equal("0", Click("C 2 * 0 ="))
        Assert.Equal("-5", Click("C 2 - 2 = - 5 ="))
    End Sub

    <Fact>
    Public Sub BackspaceAndClear()
        Assert.Equal("1", Click("1 2 ←"))
        Assert.Equal("0", Click("←"))
        Assert.Equal("0", Click("C 2 - 5 = ←"))
        Assert.Equal("0", Click("5 + 3 C"))
        Assert.Equal("", History)
    End Sub

    <Fact>
    Public Sub TypingActsAsKeys()
        For Each c In "12+7*2="
            Raise(form, "OnKeyPress", New KeyPressEventArgs(c))
        Next
        Assert.Equal("38", Entry)
    End Sub

    <Fact>
    Public Sub PointerSwapsKeySkins()
        ' The form itself is no key: the pointer over it changes nothing.
        Raise(form, "OnMouseEnter", EventArgs.Empty)
        Dim seen As New List(Of Image)
        For Each caption In {"7", "=", "0"}
            Dim keyLabel = Key(caption)
            Dim skins As New List(Of Image) From {keyLabel.Image}
            For Each handler In {"OnMouseEnter", "OnMouseDown", "OnMouseUp", "OnMouseLeave"}
                Raise(keyLabel, handler, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                skins.Add(keyLabel.Image)
            Next
            ' normal, hover, pressed; back to normal on release and on leaving
            Assert.Equal(3, skins.Distinct().Count())
            Assert.Same(skins(0), skins(3))
            Assert.Same(skins(0), skins(4))
            seen.AddRange(skins)
        Next
        Assert.Equal(9, seen.Distinct().Count())
    End Sub

    <Fact>
    Public Sub RootGoesOnAsTheEntry()
        Assert.Equal("3", Click("9 √"))
        Assert.Equal(" sqrt(9)", History)
        Assert.Equal("3", Click("="))
        Assert.Equal("2", Click("C 2 + 1 6 √ √"))
        Assert.Equal(" 2 + sqrt(4)", History)
        Assert.Equal("4", Click("="))
        Assert.Equal("5", Click("C 1 6 √ + 1 ="))
    End Sub

    <Fact>
    Public Sub PointIsRefusedOnlyWhileTheEntryHoldsOne()
        Assert.Equal("2", Click("1 . 5 + 2 . 2 5 = C 0 . 5 * 4 ="))
        Assert.Equal("4.5", Click("C 1 . 5 + 2 = . + 1 ="))
    End Sub

    <Fact>
    Public Sub MemoryKeys()
        Assert.Equal("7", Click("5 MS C 2 + MR ="))
        Assert.Equal("21", Click("C 2 + MR * 3 ="))
        Assert.Equal("6", Click("C 5 MS C 3 M+ C 2 M- C MR"))
        Assert.Equal("0", Click("C 5 MS MC C 9 MR"))
    End Sub

    <Fact>
    Public Sub EntryKeys()
        Assert.Equal("0", Click("2 + 5 CE"))
        Assert.Equal(" 2 +", History)
        Assert.Equal("5", Click("3 ="))
        Assert.Equal("6", Click("C 4 ± + 1 0 ="))
        Assert.Equal("0.5", Click("C 5 0 %"))
        Assert.Equal("0.25", Click("C 4 1/×"))
    End Sub
End Class
