Imports System.Reflection
Imports System.Windows.Forms
Imports LorraTix

''' <summary>
''' The keypad dialogs, shown modally as the point-of-sale program shows them and driven from inside
''' by their own buttons and by keyboard messages to the text box.
''' </summary>
<Collection("LorraTix")>
Public Class KeypadTests
    ''' <summary>Shows the dialog (pShow) and runs pDrive on its UI thread once it is on screen.</summary>
    Private Shared Function Drive(ByVal f As Form, ByVal pDrive As Action, ByVal pShow As Func(Of Object)) As Object
        ' Ready sets up the program's globals before any dialog is created.
        Env.Ready()
        Dim h As EventHandler = Nothing, err As Exception = Nothing
        ' The handler acts only when the form becomes visible, then removes itself. A hide
        ' therefore never runs pDrive, and a form reused for a second Drive gets a fresh handler.
        h = Sub()
                If Not f.Visible Then Return
                RemoveHandler f.VisibleChanged, h
                ' BeginInvoke queues pDrive to run after the show completes, inside the modal loop
                ' pShow is blocked in. pDrive must close the dialog or pShow never returns.
                f.BeginInvoke(Sub()
                                  Try
                                      pDrive()
                                  Catch ex As Exception
                                      err = ex : f.Hide()    ' a failure must not leave the dialog open
                                  End Try
                              End Sub)
            End Sub
        AddHandler f.VisibleChanged, h
        Dim r As Object = pShow()
        ' The driver's exception is rethrown only after the dialog has returned, so the test fails
        ' with it instead of hanging.
        If err IsNot Nothing Then Throw err
        Return r
    End Function

    ''' <summary>Clicks the form's own buttons, by name; returns the text box's text.</summary>
    Private Shared Function Press(ByVal f As Form, ParamArray psButtons() As String) As String
        For Each s As String In psButtons
            ' Find searches nested controls as well and clicks the first match. A missing name
            ' fails on the empty array.
            CType(f.Controls.Find(s, True)(0), Button).PerformClick()
        Next
        Return f.Controls.Find("txtKey", True)(0).Text
    End Function

    ''' <summary>Typed keys: WM_CHAR for each character, WM_KEYDOWN for Enter, as the keyboard sends them.</summary>
    Private Shared Sub Type(ByVal t As TextBox, ByVal psText As String, Optional ByVal pbEnter As Boolean = False)
        ' WndProc is protected, so it is reached through reflection. It runs the text box's own
        ' handling at once, bypassing the message queue.
        Dim wp As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each c As Char In psText
            wp.Invoke(t, {Message.Create(t.Handle, &H102, New IntPtr(AscW(c)), IntPtr.Zero)})
        Next
        If pbEnter Then wp.Invoke(t, {Message.Create(t.Handle, &H100, New IntPtr(Keys.Enter), IntPtr.Zero)})
    End Sub

    <Fact>
    Public Sub frmANumKey_ShowInput_takes_buttons_and_keyboard_and_Enter_confirms()
        Using f As New frmANumKey
            Dim s As String = ""
            Dim r = Drive(f, Sub()
                                 Press(f, "cmdKeyA", "cmdNum1", "cmdKey5")
                                 Type(f.txtKey, "b2", True)
                             End Sub, Function() f.ShowInput(s, "X"))
            Assert.Equal(True, r)
            ' Starting from X, the buttons add A, 1 and, as the expected value shows, a colon for
            ' cmdKey5. Then b2 is typed.
            Assert.Equal("XA1:b2", s)
        End Using
    End Sub

    <Fact>
    Public Sub fmANumKey_ShowInput_at_bottom_right_takes_keyboard_and_buttons_and_OK_confirms()
        Using f As New fmANumKey
            Dim s As String = "", focus As Control = Nothing, right, bottom As Integer
            Dim r = Drive(f, Sub()
                                 ' Position and focus are read once the dialog is on screen,
                                 ' before any input.
                                 right = f.Right : bottom = f.Bottom : focus = f.ActiveControl
                                 Type(f.txtKey, "b")
                                 Press(f, "cmdA", "cmdNum00", "cmdKey2", "cmdOK")
                             End Sub, Function() f.ShowInput(s))
            Assert.Equal(True, r)
            ' The typed b is followed by A, 00 and a slash from cmdKey2. OK then returns True.
            Assert.Equal("bA00/", s)
            Assert.Same(f.txtKey, focus)
            Assert.Equal({Screen.PrimaryScreen.WorkingArea.Right, Screen.PrimaryScreen.WorkingArea.Bottom}, {right, bottom})
        End Using
    End Sub

    <Fact>
    Public Sub Exit_returns_False_and_the_text_typed_so_far()
        For Each f As Object In New Form() {New frmANumKey, New fmANumKey}
            Dim s As String = ""
            ' f is Object, so ShowInput is called late-bound on either dialog class.
            Assert.Equal(False, Drive(f, Sub() Press(f, "cmdNum5", "cmdExit"), Function() f.ShowInput(s)))
            Assert.Equal("5", s)
            f.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub A_reused_dialog_closed_by_its_window_after_an_OK_returns_False()
        For Each f As Object In New Form() {New frmANumKey, New fmANumKey}
            Dim s As String = ""
            Assert.Equal(True, Drive(f, Sub() Press(f, "cmdNum5", "cmdOK"), Function() f.ShowInput(s)))
            ' A second showing of the same instance, closed by its window, returns False, so the
            ' earlier OK does not carry over.
            Assert.Equal(False, Drive(f, Sub() f.Close(), Function() f.ShowInput(s)))
            f.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub Back_drops_the_last_character_and_Clear_empties()

        For Each f As Object In New Form() {New frmANumKey, New fmANumKey}
            Dim seen As New List(Of String), s As String = ""
            Drive(f, Sub()
                         seen.Add(Press(f, "cmdBack", "cmdNum3"))
                         seen.Add(Press(f, "cmdClear", "cmdBack"))
                         Press(f, "cmdNum9", "cmdOK")
                     End Sub, Function() f.ShowInput(s, "AB12"))
            ' Tracing from AB12: Back gives AB1 and 3 gives AB13. Clear empties it and Back on
            ' empty leaves it empty. Then 9 and OK return 9.
            Assert.Equal({"AB13", "", "9"}, seen.Concat({s}))
            f.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub EnterPWD_masks_and_starts_empty_then_ShowInput2_shows_plain_text_and_its_label()
        Using f As New frmANumKey
            Dim s As String = "", mask As Char
            Dim r = Drive(f, Sub()
                                 mask = f.txtKey.PasswordChar
                                 Press(f, "cmdNum1", "cmdKeyZ", "cmdOK")
                             End Sub, Function() f.EnterPWD(s, "old"))
            ' EnterPWD masks with a star and ignores old, so the result is just 1Z.
            Assert.Equal({"True", "1Z", "*"}, {CStr(r), s, mask})
            r = Drive(f, Sub()
                             mask = f.txtKey.PasswordChar
                             Press(f, "cmdNum4", "cmdOK")
                         End Sub, Function() f.ShowInput2(s, "Table", "1"))
            ' ShowInput2 on the same form appends 4 to its initial 1 and clears the mask. Its
            ' label becomes the form's caption.
            Assert.Equal({"True", "14", Chr(0), "Table"}, {CStr(r), s, mask, f.Text})
        End Using
    End Sub
End Class
