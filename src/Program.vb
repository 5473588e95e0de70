Option Compare Text

''' <summary>
''' The program's start: settings, the database, the print form and the handhelds' TCP server.
''' The server's messages are logged and printed on the UI thread until the window is closed.
''' </summary>
Module Program
    Private WithEvents moServ As CServMO
    Private mSlip As frmTM88

    Sub Main()
        If Not InitProgram() Then Exit Sub
        mSlip = New frmTM88
        Dim hSlip As IntPtr = mSlip.Handle    ' BeginInvoke needs the window before the first message
        moServ = New CServMO
        moServ.StartServ()
        WriteLog(App.EXEName & " started")
        Application.Run(mSlip)
        moServ.StopServ()
    End Sub

    ''' <summary>
    ''' The settings, the database and the globals that the server and the slips read; psPath is
    ''' the folder of the INI and logs when not DAT and LOG beside the exe's folder.
    ''' </summary>
    Public Function InitProgram(Optional ByVal psPath As String = "") As Boolean
        InitGlobal("", psPath)
        If InitINIgCNT() = False Then Return False
        gCntStr = gDS
        goFC = New FitsConnection(gCnt, gCntStr)
        gStoreID = getIni("PARAM", "StoreID")
        gPOSID = getIni("PARAM", "POSID")
        gUserID = GetSetting("SYS", "ID", "UserID", "")
        If Not GetParamValue("OPDATE", gOPDate) Then gOPDate = Format(Now, gCalendar)
        gvNoByDate = Format(If(IsDate(gOPDate), CVDate(gOPDate), Now), "yyyyMMdd")   ' the slips' numbering key (NoBy), as the server's
        Return True
    End Function

    Private Sub moServ_NotifyEvent(ByVal psMessage As String) Handles moServ.NotifyEvent
        WriteLog(psMessage)
        mSlip.BeginInvoke(New Action(Of String)(AddressOf PrintMessage), psMessage)
    End Sub

    ''' <summary>
    ''' "ORDER:pid,time" prints that round's order slip and "ORDER:pid,LIST" the whole order as a reprint,
    ''' "PO_NO:no" the pre-order, "OPNTBL&lt;table&gt;,&lt;pass code&gt;" the table's QR slip.
    ''' </summary>
    Sub PrintMessage(ByVal psMessage As String)
        Dim sAry() As String
        If psMessage.StartsWith("ORDER:") Then
            sAry = Split(Mid(psMessage, 7), ",")
            mSlip.PrintOrderS1(sAry(0), If(sAry(1) = "LIST", "", sAry(1)), "")
        ElseIf psMessage.StartsWith("PO_NO:") Then
            mSlip.Print_PO(Mid(psMessage, 7))
        ElseIf psMessage.StartsWith("OPNTBL") Then
            sAry = Split(Mid(psMessage, 7), ",")
            mSlip.PrintMPO_QRCode(GetSetting("AP7", "KP", "OrderPrinter", ""), sAry(0), sAry(1), "")
        End If
    End Sub
End Module
