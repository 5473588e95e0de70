' An on-screen keypad dialog for typing a short text value. Digit, letter and symbol buttons
' append characters through KeyIn, Back and Clear edit the text box, and OK (or Enter) versus Exit
' decides whether the input counts. Callers open it modally through ShowInput, ShowInput2 or
' EnterPWD. Each of these clears mbInputOK, calls ShowDialog, and after the form hides copies
' txtKey into the ByRef argument, returning True only if OK was pressed. Option Compare Text makes
' string comparisons in this file case-insensitive.
Option Compare Text

Public Class frmANumKey
    ''' <summary>
    ''' Default text from the last Show call; initForm copies it into txtKey, but initForm runs only
    ''' from the constructor, while this is still empty.
    ''' </summary>
    Private msDefault As String = ""
    ''' <summary>
    ''' True only after OK; every Show method resets it before ShowDialog and Exit clears it, so the
    ''' dialog ending any other way reports False.
    ''' </summary>
    Private mbInputOK As Boolean = False

    ''' <summary>
    ''' Win32 keyboard-layout functions from user32; GetKeyboardLayout and GetKeyboardLayoutName are
    ''' called by SwitchKB.
    ''' </summary>
    Private Declare Function ActivateKeyboardLayout Lib "user32" (ByVal HKL As Integer, ByVal flags As Integer) As Integer
    Private Declare Function GetKeyboardLayout Lib "user32" (ByVal dwLayout As Integer) As Integer
    Private Declare Function GetKeyboardLayoutName Lib "user32" Alias "GetKeyboardLayoutNameA" (ByVal pwszKLID As String) As Integer

    ''' <summary>
    ''' Win32 values: the buffer length for a layout name, and the flags ActivateKeyboardLayout
    ''' takes to step to the next or previous layout.
    ''' </summary>
    Private Const KL_NAMELENGTH = 9
    Private Const HKL_NEXT = 1
    Private Const HKL_PREV = 0

    Private Sub SwitchKB()
        On Error GoTo L1

        Dim lngRet As Integer
        Dim strKLID As String = ""

        ' A thread id of 0 asks for the layout of the calling thread.
        lngRet = GetKeyboardLayout(0&)
        GetKeyboardLayoutName(strKLID)
        If LeftFS(strKLID, 4) <> "0000" Then
        End If
L0:
        On Error Resume Next
        Exit Sub
' Errors are reported to ErrorProc under this routine's name, then control jumps to L0 and leaves
' quietly.
L1:
        ErrorProc("frmANumKey_SwitchKB")
        GoTo L0
        Resume Next
    End Sub

    ''' <summary>
    ''' InitializeComponent must run before initForm, because initForm reads and sets txtKey.
    ''' </summary>
    Sub New()
        ' initializing the form
        InitializeComponent()
        Call initForm()
    End Sub

    ''' <summary>
    ''' Puts the form in its starting state: default text with the caret at the end, input flag
    ''' cleared, form centred by CCenterForm and title blanked, with a wait cursor shown meanwhile.
    ''' </summary>
    Private Sub initForm()
        On Error GoTo L1

        Me.Cursor = Cursors.WaitCursor

        ' initialize all controls
        txtKey.Text = msDefault
        ' Placing the caret after the last character makes typed keys continue the existing text.
        txtKey.SelectionStart = Len(txtKey.Text)
        mbInputOK = False

        Call CCenterForm(Me)

        Me.Text = ""

        Me.Cursor = Cursors.Default

L0:
        On Error Resume Next
        Exit Sub
L1:
        ' Failures are logged through ErrorSave and the routine exits without raising.
        ErrorSave("initForm", "")
        GoTo L0
        Resume Next
    End Sub

    ''' <summary>
    ''' When the form receives an Enter key press, it acts as though OK were clicked, so the dialog
    ''' closes with mbInputOK True.
    ''' </summary>
    Private Sub fmKB_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Enter Then cmdOK.PerformClick()
    End Sub

    Private Sub fmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    ''' <summary>
    ''' Cancel path: the flag is cleared and the form hidden, which ends the caller's ShowDialog.
    ''' The caller still receives whatever text is in the box, but the Show method returns False.
    ''' </summary>
    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        ' exit this program
        On Error Resume Next

        mbInputOK = False
        txtKey.Focus()
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Empties the box without closing; the default text is not restored.
    ''' </summary>
    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        ' clear all daa

        txtKey.Text = ""
        txtKey.Focus()
    End Sub

    ''' <summary>
    ''' Deletes the last character, for example "AB7" with length 3 becomes Mid$("AB7", 1, 2) =
    ''' "AB". An empty box is left unchanged.
    ''' </summary>
    Private Sub cmdBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click

        Dim li_Len
        Dim ls_InputText

        ls_InputText = txtKey.Text
        li_Len = txtKey.TextLength

        If li_Len > 0 Then
            ls_InputText = Mid$(ls_InputText, 1, (li_Len - 1))
            txtKey.Text = ls_InputText
        End If

        txtKey.Focus()
        txtKey.SelectionStart = txtKey.Text.Length
    End Sub

    ''' <summary>
    ''' Appends psKey to the end of the text, regardless of where the caret sits. If the result
    ''' would exceed MaxLength the key is dropped; with MaxLength 4 and text "1234", pressing 5
    ''' gives length 5 &gt; 4, so nothing changes. Focus and caret return to the end of txtKey
    ''' afterwards.
    ''' </summary>
    Private Sub KeyIn(ByVal psKey As String)
        Dim lsInput As String = ""

        lsInput = txtKey.Text & psKey

        If Len(lsInput) > txtKey.MaxLength Then

        Else
            txtKey.Text = lsInput
        End If

        txtKey.Focus()
        txtKey.SelectionStart = txtKey.Text.Length
    End Sub

    ''' <summary>
    ''' Each digit button passes its own digit to KeyIn.
    ''' </summary>
    Private Sub cmdNum0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum0.Click
        KeyIn("0")
    End Sub

    Private Sub cmdNum1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum1.Click
        KeyIn("1")
    End Sub

    Private Sub cmdNum2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum2.Click
        KeyIn("2")
    End Sub

    Private Sub cmdNum3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum3.Click
        KeyIn("3")
    End Sub

    Private Sub cmdNum4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum4.Click
        KeyIn("4")
    End Sub

    Private Sub cmdNum5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum5.Click
        KeyIn("5")
    End Sub

    Private Sub cmdNum6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum6.Click
        KeyIn("6")
    End Sub

    Private Sub cmdNum7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum7.Click
        KeyIn("7")
    End Sub

    Private Sub cmdNum8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum8.Click
        KeyIn("8")
    End Sub

    Private Sub cmdNum9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum9.Click
        KeyIn("9")
    End Sub

    ''' <summary>
    ''' Marks the input as accepted and hides the form, which returns control to the caller waiting
    ''' in ShowDialog.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' procedure of password pad
        On Error Resume Next

        mbInputOK = True
        txtKey.Focus()
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Shows the keypad with visible characters, a blank label and psDefault pre-filled. There is
    ''' no As clause, so the Boolean comes back as Object. Any exception from ShowDialog is
    ''' swallowed; the text is still copied out and the result stays False.
    ''' </summary>
    Function ShowInput(ByRef psInputText As String, Optional ByVal psDefault As String = "")
        Dim lb_Result As Object = False

        ' set text display
        msDefault = psDefault
        lblMsg.Text = ""
        txtKey.Text = psDefault
        txtKey.Focus()
        txtKey.SelectionStart = Len(txtKey.Text)

        Try
            ' Chr(0) turns masking off, undoing the "*" that EnterPWD may have left from an
            ' earlier call.
            txtKey.PasswordChar = Chr(0)
            mbInputOK = False
            ShowDialog()
        Catch ex As Exception

        End Try

        psInputText = txtKey.Text

        If mbInputOK Then
            lb_Result = True
        End If

        Return (lb_Result)
    End Function

    ''' <summary>
    ''' Same as ShowInput, but psLabel is shown both in lblMsg and as the window title. ShowInput
    ''' does not reset the title, so a later ShowInput call keeps this psLabel as its caption.
    ''' </summary>
    Function ShowInput2(ByRef psInputText As String, ByVal psLabel As String, Optional ByVal psDefault As String = "")
        Dim lb_Result As Object = False

        ' set text display
        msDefault = psDefault
        lblMsg.Text = psLabel
        txtKey.Text = psDefault
        Me.Text = psLabel
        txtKey.Focus()
        txtKey.SelectionStart = Len(txtKey.Text)

        Try
            txtKey.PasswordChar = Chr(0)
            mbInputOK = False
            ShowDialog()
        Catch ex As Exception

        End Try

        psInputText = txtKey.Text

        If mbInputOK Then
            lb_Result = True
        End If

        Return (lb_Result)
    End Function

    ''' <summary>
    ''' Password entry: the box always starts empty and shows "*" for each character. psDefault is
    ''' only stored in msDefault and never displayed. The result is False unless OK is pressed, and
    ''' also False after an error, which goes to ErrorProc.
    ''' </summary>
    Function EnterPWD(ByRef psInputText As String, Optional ByVal psDefault As String = "")
        On Error GoTo L1
        Dim sTempText As String = ""
        Dim lsText As String = ""
        Dim li_Key As Integer

        EnterPWD = False

        txtKey.Text = ""
        msDefault = psDefault
        txtKey.PasswordChar = "*"
        mbInputOK = False

        ShowDialog()

        psInputText = txtKey.Text

        If mbInputOK Then
            EnterPWD = True

        End If
L0:
        On Error Resume Next

        Exit Function
L1:
        ErrorProc("EnterPWD")
        GoTo L0
        Resume Next
        Return (EnterPWD)
    End Function
#Region "KeyPad"
    ''' <summary>
    ''' Letter and symbol buttons; the button names do not always match the character typed, for
    ''' example cmdKey5 types ":" and cmdKey1 types "%".
    ''' </summary>
    Private Sub cmdKey5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey5.Click
        KeyIn(":")
    End Sub

    Private Sub cmdKeyA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyA.Click
        KeyIn("A")
    End Sub

    Private Sub pnlKey_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlKey.Paint

    End Sub

    Private Sub cmdKeyQ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyQ.Click
        KeyIn("Q")
    End Sub

    Private Sub cmdKeyZ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyZ.Click
        KeyIn("Z")
    End Sub

    Private Sub cmdKeyW_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyW.Click
        KeyIn("W")
    End Sub

    Private Sub cmdKeyE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyE.Click
        KeyIn("E")
    End Sub

    Private Sub cmdKeyR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyR.Click
        KeyIn("R")
    End Sub

    Private Sub cmdKeyT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyT.Click
        KeyIn("T")
    End Sub

    Private Sub cmdKeyY_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyY.Click
        KeyIn("Y")
    End Sub

    Private Sub cmdKeyU_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyU.Click
        KeyIn("U")
    End Sub

    Private Sub cmdKeyI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyI.Click
        KeyIn("I")
    End Sub

    Private Sub cmdKeyO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyO.Click
        KeyIn("O")
    End Sub

    Private Sub cmdKeyP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyP.Click
        KeyIn("P")
    End Sub

    Private Sub cmdKey1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey1.Click
        KeyIn("%")
    End Sub

    Private Sub cmdKeyS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyS.Click
        KeyIn("S")
    End Sub

    Private Sub cmdKeyD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyD.Click
        KeyIn("D")
    End Sub

    Private Sub cmdKeyF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyF.Click
        KeyIn("F")
    End Sub

    Private Sub cmdKeyG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyG.Click
        KeyIn("G")
    End Sub

    Private Sub cmdKeyH_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyH.Click
        KeyIn("H")
    End Sub

    Private Sub cmdKeyJ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyJ.Click
        KeyIn("J")
    End Sub

    Private Sub cmdKeyK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyK.Click
        KeyIn("K")
    End Sub

    Private Sub cmdKeyL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyL.Click
        KeyIn("L")
    End Sub

    Private Sub cmdKeyX_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyX.Click
        KeyIn("X")
    End Sub

    Private Sub cmdKeyC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyC.Click
        KeyIn("C")
    End Sub

    Private Sub cmdKeyV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyV.Click
        KeyIn("V")
    End Sub

    Private Sub cmdKeyB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyB.Click
        KeyIn("B")
    End Sub

    Private Sub cmdKeyN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyN.Click
        KeyIn("N")
    End Sub

    Private Sub cmdKeyM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyM.Click
        KeyIn("M")
    End Sub

    ''' <summary>
    ''' cmdKey3, cmdKey2 and cmdKey4 type ".", "/" and "-".
    ''' </summary>
    Private Sub cmdKey3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey3.Click
        KeyIn(".")
    End Sub

    Private Sub cmdKey2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey2.Click
        KeyIn("/")
    End Sub

    Private Sub cmdKey4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey4.Click
        KeyIn("-")
    End Sub
#End Region

    ''' <summary>
    ''' cmdKey6 and cmdKey7 sit outside the KeyPad region but work the same way, typing "_" and "+".
    ''' </summary>
    Private Sub cmdKey6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey6.Click
        KeyIn("_")
    End Sub

    Private Sub cmdKey7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKey7.Click
        KeyIn("+")
    End Sub
End Class
