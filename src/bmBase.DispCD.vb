' Sends up to three text lines to a customer display on a serial port, picking the baud rate and
' the byte sequence from the display type string. An empty type and the two screen types return at
' once. Every other type opens the port, writes that type's sequence through PortPut, then closes
' the port. Option Compare Text makes the type and label matching case-insensitive, so "led8n"
' selects the same branch as "LED8N".
Option Compare Text
Option Strict Off
Option Explicit On


Partial Module bmBase

    Public Sub DispCD(ByVal pvCDtype As String, ByVal psCDPort As String, ByVal pvLine1 As String,
                      ByVal pvLine2 As String, ByVal pvLine3 As String)
        On Error GoTo ErrHnd
        Dim mhPort As IntPtr
        Dim msResult As String, msTemp As Object
        Dim miBaudRate As Integer

        'Open Com Port
        msResult = ""
        ' The default rate is 9600. LED8N is the only type that changes it, to 2400. The screen
        ' types leave before any port is opened.
        miBaudRate = 9600
        Select Case pvCDtype
            Case "", "SCREEN", "SCREENFS"
                Exit Sub
            Case "LED8N"
                miBaudRate = 2400
            Case Else
        End Select
        ' If the port fails to open, the failure is logged and nothing is written.
        If PortOpen(psCDPort, mhPort, miBaudRate, 0, 1000, 8) = False Then
            msResult = _T("客顯器通訊埠開啟錯誤:" & psCDPort, "")
            WriteLog(msResult)
            Exit Sub
        End If

        'Write Data
        Select Case pvCDtype
            Case "LED8N"
                msTemp = Chr(&H1B) & "QA" & pvLine1 & Chr(13)
                PortPut(mhPort, msTemp)

                ' Each translated label, and "OFF", maps to ESC "s" plus a digit from 0 to 4; for
                ' example, the total label sends ESC "s2".
                Select Case pvLine2
                    Case _T("單價", "")
                        msTemp = Chr(&H1B) & "s" & "1"
                        PortPut(mhPort, msTemp)
                    Case _T("總計", "")
                        msTemp = Chr(&H1B) & "s" & "2"
                        PortPut(mhPort, msTemp)
                    Case _T("收款", "")
                        msTemp = Chr(&H1B) & "s" & "3"
                        PortPut(mhPort, msTemp)
                    Case _T("找零", "")
                        msTemp = Chr(&H1B) & "s" & "4"
                        PortPut(mhPort, msTemp)
                    Case "OFF"
                        msTemp = Chr(&H1B) & "s" & "0"
                        PortPut(mhPort, msTemp)
                    Case Else
                        '2007/1/4-----開始
                        msTemp = Chr(&H1B) & "QA0.0" & Chr(13)
                        PortPut(mhPort, msTemp)
                        msTemp = Chr(&H1B) & "s" & "1"
                        PortPut(mhPort, msTemp)
                        '2007/1/4-----結束

                End Select
            Case "D110"
                msTemp = Chr(&H1B) & Chr(&H40)
                PortPut(mhPort, msTemp)
                Pause(0.05)
                msTemp = FixLenLeft(pvLine1, 20)
                PortPut(mhPort, msTemp)
                msTemp = FixLenLeft(pvLine2, 20)
                PortPut(mhPort, msTemp)
            Case "CD7110" 'H-CDe
                msTemp = Chr(&H1B) & Chr(&H40)
                PortPut(mhPort, msTemp)
                Pause(0.05)
                msTemp = FixLenRight(pvLine1, 10)
                PortPut(mhPort, msTemp)
            Case "D300" 'H-CD8232 D-300 8c*2r H-CDe 2*20
                msTemp = Chr(&HC)
                PortPut(mhPort, msTemp)
                DoEvents()
                msTemp = FixLenLeft(pvLine1, 20) & Chr(13)
                PortPut(mhPort, msTemp)
                msTemp = FixLenLeft(pvLine2, 20) & Chr(13)
                PortPut(mhPort, msTemp)
                msTemp = FixLenLeft(pvLine3, 30) & Chr(13)
                PortPut(mhPort, msTemp)
            Case "WD304" 'H-CD PCD300 8c*2r
                msTemp = Chr(&HC)
                PortPut(mhPort, msTemp)
                ' Each line gets its own ESC "qA"/"qB"/"qC" prefix, with width 30.
                msTemp = Chr(&H1B) & "qA" & FixLenLeft(pvLine1, 30) & Chr(13)
                PortPut(mhPort, msTemp)
                msTemp = Chr(&H1B) & "qB" & FixLenLeft(pvLine2, 30) & Chr(13)
                PortPut(mhPort, msTemp)
                msTemp = Chr(&H1B) & "qC" & FixLenLeft(pvLine3, 30) & Chr(13)
                PortPut(mhPort, msTemp)
            Case "Noritake" ' Noritake-Nab&Nat&Nas, RSD16
                msTemp = Chr(&HE)
                PortPut(mhPort, msTemp)
                msTemp = Chr(&H1B) & Chr(&H48) & Chr(0) 'TURN OFF CURSOR ;H
                PortPut(mhPort, msTemp)
                msTemp = FixLenLeft(pvLine1, 20)
                PortPut(mhPort, msTemp)
                msTemp = FixLenLeft(pvLine2, 20)
                PortPut(mhPort, msTemp)
            Case "CD8240"
                msTemp = Chr(&HC)
                PortPut(mhPort, msTemp)
                ' Same layout as WD304, but with uppercase row letters and width 15.
                msTemp = Chr(&H1B) & "QA" & FixLenLeft(pvLine1, 15) & Chr(13)
                PortPut(mhPort, msTemp)
                msTemp = Chr(&H1B) & "QB" & FixLenLeft(pvLine2, 15) & Chr(13)
                PortPut(mhPort, msTemp)
                msTemp = Chr(&H1B) & "QC" & FixLenLeft(pvLine3, 15) & Chr(13)
                PortPut(mhPort, msTemp)
            Case "PD7120"
                msTemp = ""
                PortPut(mhPort, msTemp)
                Pause(0.01)
                ' Width 18, with no line terminator between the two lines.
                msTemp = FixLenLeft(pvLine1, 18)
                PortPut(mhPort, msTemp)
                msTemp = FixLenLeft(pvLine2, 18)
                PortPut(mhPort, msTemp)
            Case "PD7220"
                msTemp = Chr(21)
                PortPut(mhPort, msTemp)
                Pause(0.01)
                ' Left only cuts the text to 18 characters without padding, so an empty write goes
                ' between the lines instead of fixed-width filling.
                msTemp = Microsoft.VisualBasic.Left(pvLine1, 18)
                PortPut(mhPort, msTemp)
                msTemp = ""
                PortPut(mhPort, msTemp)
                msTemp = Microsoft.VisualBasic.Left(pvLine2, 18)
                PortPut(mhPort, msTemp)
            Case Else
                ' An unknown type is logged but still gets the same output as D110.
                msResult = _T("客顯器型別設定錯誤:" & pvCDtype, "")
                WriteLog(msResult)
                msTemp = Chr(&H1B) & Chr(&H40)
                PortPut(mhPort, msTemp)
                Pause(0.05)
                msTemp = FixLenLeft(pvLine1, 20)
                PortPut(mhPort, msTemp)
                msTemp = FixLenLeft(pvLine2, 20)
                PortPut(mhPort, msTemp)
        End Select

        'Close Com Port
        PortClose(mhPort)
ExitProc:
        On Error Resume Next
        Exit Sub
' ErrorProc receives the routine name, then execution resumes at ExitProc. That path does not pass
' through PortClose.
ErrHnd:
        ErrorProc("DispCD")
        Resume ExitProc
        Resume Next
    End Sub

End Module
