''' <summary>
''' Builds a calculator window at run time: a display panel with a history line and an entry line,
''' and a grid of 28 labels that act as keys, skinned with images read from a "cal" folder under the
''' current directory. Mouse events on the keys swap skins, while clicks and form key presses send
''' one key's text to EnterNum. EnterNum edits the entry and history text and keeps a memory value
''' between calls. "=" hands the history to Calculate, which evaluates it left to right and puts the
''' result back in the entry. The history label is the only place that holds pending operands and
''' operators.
''' </summary>
Public Class Form1
    Dim pnlText As New Panel With {.Top = 25, .Left = 10, .Parent = Me, .Height = 50, .Width = 190}
    Dim pnlBtn As New Panel With {.Top = 70, .Left = 10, .Parent = Me, .Height = 250, .Width = Width}
    ''' <summary>
    ''' The entry line sits at top 20 in the display panel, below lblShowNum, which keeps the
    ''' default top of 0 and shows the pending history.
    ''' </summary>
    Dim lblEnterNum As New Label With {.Parent = pnlText, .Width = pnlText.Width - 10, .BackColor = Color.Transparent, .Height = 30, .Top = 20, .Left = 7, .TextAlign = ContentAlignment.MiddleRight, .ForeColor = ColorTranslator.FromHtml("#333333")}
    Dim lblShowNum As New Label With {.Parent = pnlText, .Width = pnlText.Width - 10, .Left = 7, .BackColor = Color.Transparent, .TextAlign = ContentAlignment.MiddleRight, .ForeColor = ColorTranslator.FromHtml("#333333")}
    ''' <summary>
    ''' Slots hold the skins loaded from 0.jpg to 10.jpg: 0/1/2 normal key, "=" and "0"; 3/4/5
    ''' hover; 7/8/9 pressed; 6 entry panel; 10 form background.
    ''' </summary>
    Dim imgBtn(10) As Image
    Sub New()
        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Receives a key's caption or a typed character and matches it exactly, so a lowercase "c"
    ''' does not clear. Digits build the entry, operators move the entry into the history, and the
    ''' other keys change the entry or the memory in place.
    ''' </summary>
    Sub EnterNum(ByVal num As String)
        ' Static, so the flag and the memory persist between calls.
        Static isJustEnterSymbol As Boolean = False
        Static memory As Double = 0

        ' A typed digit replaces a lone "0" instead of following it; "." is not a digit for Like
        ' "#", so "0" then "." gives "0.".
        If lblEnterNum.Text = "0" And num Like "#" Then
            lblEnterNum.Text = ""
        End If
        ' " sqrt(x)" ends the history only to record the step: "=", the operators and the next √
        ' drop it and go on from the root in the entry, after any pending " number op".
        If lblShowNum.Text.Contains(" sqrt(") And num Like "[-+*/=√]" Then
            lblShowNum.Text = RTrim(Split(lblShowNum.Text, " sqrt(")(0))
        End If
        Select Case num
            Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "."
                ' One "." per number: refused while the entry already holds one.
                If num = "." And lblEnterNum.Text.Contains(".") Then
                    Exit Sub
                Else
                    lblEnterNum.Text = lblEnterNum.Text & num
                    isJustEnterSymbol = False
                End If
            Case "+", "-", "*", "/"
                ' Repeated operators are ignored until a digit or MR clears the flag. After an
                ' operator the entry resets to "0", so the history grows as " 5 +", and its
                ' leading space is removed by Trim before calculating.
                If isJustEnterSymbol = True Or lblEnterNum.Text = "" Then
                    Exit Sub
                Else
                    isJustEnterSymbol = True
                    lblShowNum.Text = lblShowNum.Text & " " & lblEnterNum.Text & " " & num
                    lblEnterNum.Text = "0"
                End If
            Case "√"
                If Not lblEnterNum.Text = "" Then
                    ' Example: history " 5 +" with entry "9" becomes history " 5 + sqrt(9)" with
                    ' entry "3". The entry text is converted implicitly to Double for Math.Sqrt,
                    ' and the result is converted back to text.
                    lblShowNum.Text = lblShowNum.Text & " sqrt(" & lblEnterNum.Text & ")"
                    lblEnterNum.Text = Math.Sqrt(lblEnterNum.Text)
                End If
            Case "←"
                If Not lblEnterNum.Text = "" Then
                    lblEnterNum.Text = Mid(lblEnterNum.Text, 1, lblEnterNum.Text.Length - 1)
                End If
                ' Removing the last character leaves the entry at "0" rather than blank or a lone "-".
                If lblEnterNum.Text = "" Or lblEnterNum.Text = "-" Then
                    lblEnterNum.Text = "0"
                End If
            Case "C"
                lblEnterNum.Text = "0" : lblShowNum.Text = ""
            Case "="
                If Not lblEnterNum.Text = "" Then
                    lblShowNum.Text = lblShowNum.Text & " " & lblEnterNum.Text
                End If
                ' Example: history " 5 +" with entry "3" is passed as "5 + 3", and the entry
                ' becomes 8.
                Calculate(Trim(lblShowNum.Text))
            Case "CE"
                lblEnterNum.Text = "0"
            Case "±"
                ' Val reads the leading number of the text as a Double, which is stored back as
                ' text; the history is left unchanged.
                lblEnterNum.Text = -Val(lblEnterNum.Text)
            Case "%"
                lblEnterNum.Text = Val(lblEnterNum.Text) / 100
            Case "1/×"
                ' With an entry of 0 this is Double division, so it yields infinity rather than
                ' throwing.
                lblEnterNum.Text = 1 / Val(lblEnterNum.Text)
            Case "MS"
                ' The memory lives only in the Static variable; nothing on screen shows it.
                memory = Val(lblEnterNum.Text)
            Case "M+"
                memory += Val(lblEnterNum.Text)
            Case "M-"
                memory -= Val(lblEnterNum.Text)
            Case "MC"
                memory = 0
            Case "MR"
                ' The recalled number stands as a typed one: the next operator goes on from it.
                lblEnterNum.Text = memory
                isJustEnterSymbol = False
        End Select
    End Sub
    ''' <summary>
    ''' Splits the history on single spaces into number, operator, number and so on, then walks the
    ''' operators in order. Each step writes its result over the right operand, so the next step
    ''' starts from it. There is no precedence: "2 + 3 * 4" gives 5 at the first step and 20 at the
    ''' second.
    ''' </summary>
    Sub Calculate(ByVal expression As String)
        Dim Result As Double
        Dim Before_Number As Double
        Dim [Operator] As String
        Dim Then_Number As Double
        Dim ArrNum() As String
        Dim i As Integer
        ArrNum = Split(expression, " ")
        ' Seeds the result, so a one-item expression still returns its value; TryParse leaves 0 if
        ' the first item is not a number.
        Double.TryParse(ArrNum(0), Result)
        ' Step 2 puts i on each operator, and the bound of length − 2 keeps i + 1 in range. A
        ' trailing operator, as in "5 +", is therefore skipped and 5 is returned.
        For i = 1 To ArrNum.Length - 2 Step 2
            Before_Number = ArrNum(i - 1)
            [Operator] = ArrNum(i)
            Then_Number = ArrNum(i + 1)
            Select Case [Operator]
                Case "+"
                    ArrNum(i + 1) = Before_Number + Then_Number
                Case "-"
                    ArrNum(i + 1) = Before_Number - Then_Number
                Case "*"
                    ArrNum(i + 1) = Before_Number * Then_Number
                Case "/"
                    ArrNum(i + 1) = Before_Number / Then_Number
            End Select
            Result = ArrNum(i + 1)
        Next
        ' Clearing the history ends the calculation; the result stays in the entry and becomes the
        ' first operand of the next operator.
        lblShowNum.Text = ""
        lblEnterNum.Text = Result
    End Sub
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        ' Added to the form after pnlText and pnlBtn, so it lies behind them in the z-order and
        ' shows skin 10 as the backdrop.
        Dim pnlBackground As New Panel
        With pnlBackground
            .Parent = Me
            .Height = Height
            .Width = Width
        End With
        Dim btnNum(27) As Label
        Dim fntBtn1 As New Font("Segoe UI", 10)
        Dim fntBtn2 As New Font("Segoe UI", 13, FontStyle.Bold)
        Dim fntTextbox As New Font("Consolas", 17)
        Dim icoFormIcon As New Icon(IO.Path.Combine(Environment.CurrentDirectory, "cal", "icon.ico"))
        Dim strText() As String = New String(27) {"MC", "MR", "MS", "M+", "M-", "←", "CE", "C", "±", "√", "7", "8", "9", "/", "%", "4", "5", "6", "*", "1/×", "1", "2", "3", "-", "=", "0", ".", "+"}
        ' Keys sit on a grid of five columns 39 pixels apart and rows 32 pixels apart. In the last
        ' row, "0" starts at x 0 and "." at 78, which leaves "0" two columns wide, and nothing
        ' sits below "=" in the last column.
        Dim locY As Integer() = New Integer(27) {15, 15, 15, 15, 15, 47, 47, 47, 47, 47, 79, 79, 79, 79, 79, 111, 111, 111, 111, 111, 143, 143, 143, 143, 143, 175, 175, 175}
        Dim locX As Integer() = New Integer(27) {0, 39, 78, 117, 156, 0, 39, 78, 117, 156, 0, 39, 78, 117, 156, 0, 39, 78, 117, 156, 0, 39, 78, 117, 156, 0, 78, 117}

        Dim i As Integer = 0
        Do
            ' Fills all eleven skin slots; if any of 0.jpg to 10.jpg is missing, Image.FromFile
            ' throws and the load stops.
            imgBtn(i) = Image.FromFile(IO.Path.Combine(Environment.CurrentDirectory, "cal", i & ".jpg"))
            i += 1
        Loop Until i > 10
        Me.Icon = icoFormIcon
        lblEnterNum.Font = fntTextbox
        lblEnterNum.Text = 0
        pnlText.BackgroundImage = imgBtn(6)
        pnlBackground.BackgroundImage = imgBtn(10)
        For i = 0 To 27
            btnNum(i) = New Label
            With btnNum(i)
                .Parent = pnlBtn
                .Width = 34
                .Height = 27
                .Text = strText(i)
                .AutoSize = False
                .Image = imgBtn(0)
                ' The size of the normal skin overrides the 34 × 27 set above; "=" and "0" then
                ' take the size of their own skins.
                .Size = imgBtn(0).Size
                .TextAlign = ContentAlignment.MiddleCenter
                .Font = fntBtn1
                .ForeColor = ColorTranslator.FromHtml("#1e395b")
            End With
            btnNum(i).Top = locY(i)
            btnNum(i).Left = locX(i)
            If strText(i) = "=" Then
                btnNum(i).Size = imgBtn(1).Size
                btnNum(i).Image = imgBtn(1)
                btnNum(i).Font = fntBtn2
            End If
            If strText(i) = "0" Then
                btnNum(i).Size = imgBtn(2).Size
                btnNum(i).Image = imgBtn(2)
            End If
            ' All 28 keys share one set of handlers, which tell the keys apart only by their text.
            AddHandler btnNum(i).MouseEnter, AddressOf btn_MouseEnter
            AddHandler btnNum(i).MouseLeave, AddressOf btn_MouseLeave
            AddHandler btnNum(i).MouseDown, AddressOf btn_MouseDown
            AddHandler btnNum(i).MouseUp, AddressOf btn_MouseUp
            AddHandler btnNum(i).Click, AddressOf btn_Click
        Next
    End Sub
    ''' <summary>
    ''' The sender is late-bound. Each skin handler first sets the ordinary key's image, then
    ''' overrides it for "0" and "=", which have their own skins.
    ''' </summary>
    Private Sub btn_MouseEnter(sender As Object, e As System.EventArgs)
        sender.Image = imgBtn(3)
        If sender.text = "0" Then
            sender.image = imgBtn(5)
        End If
        If sender.text = "=" Then
            sender.image = imgBtn(4)
        End If
    End Sub
    Private Sub btn_MouseLeave(sender As Object, e As System.EventArgs)
        sender.Image = imgBtn(0)
        If sender.text = "0" Then
            sender.image = imgBtn(2)
        End If
        If sender.text = "=" Then
            sender.image = imgBtn(1)
        End If
    End Sub
    Private Sub btn_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        sender.Image = imgBtn(7)
        If sender.text = "0" Then
            sender.image = imgBtn(9)
        End If
        If sender.text = "=" Then
            sender.image = imgBtn(8)
        End If
    End Sub
    ''' <summary>
    ''' Releasing the mouse returns the key to its normal skin, not the hover skin, even while the
    ''' pointer stays over it.
    ''' </summary>
    Private Sub btn_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        sender.Image = imgBtn(0)
        If sender.text = "0" Then
            sender.image = imgBtn(2)
        End If
        If sender.text = "=" Then
            sender.image = imgBtn(1)
        End If
    End Sub
    Private Sub btn_Click(sender As Object, e As System.EventArgs)
        ' The caption is the command, so the captions in strText must match the cases in EnterNum.
        Call EnterNum(sender.text)
    End Sub
    Private Sub Form1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' The Char is widened to a one-character String, so typed digits, ".", the four operators
        ' and "=" work, while multi-letter keys such as CE or MR can only be clicked.
        Call EnterNum(e.KeyChar)
    End Sub
End Class
