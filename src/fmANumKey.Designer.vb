<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fmANumKey
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.pnlNumKey = New System.Windows.Forms.Panel()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.cmdClear = New System.Windows.Forms.Button()
        Me.cmdNum00 = New System.Windows.Forms.Button()
        Me.cmdNum0 = New System.Windows.Forms.Button()
        Me.cmdNum3 = New System.Windows.Forms.Button()
        Me.cmdNum2 = New System.Windows.Forms.Button()
        Me.cmdNum1 = New System.Windows.Forms.Button()
        Me.cmdNum6 = New System.Windows.Forms.Button()
        Me.cmdNum5 = New System.Windows.Forms.Button()
        Me.cmdNum4 = New System.Windows.Forms.Button()
        Me.cmdNum9 = New System.Windows.Forms.Button()
        Me.cmdNum8 = New System.Windows.Forms.Button()
        Me.cmdNum7 = New System.Windows.Forms.Button()
        Me.pnlButton = New System.Windows.Forms.Panel()
        Me.cmdKey4 = New System.Windows.Forms.Button()
        Me.cmdKey3 = New System.Windows.Forms.Button()
        Me.cmdKey2 = New System.Windows.Forms.Button()
        Me.cmdKey1 = New System.Windows.Forms.Button()
        Me.cmdZ = New System.Windows.Forms.Button()
        Me.cmdY = New System.Windows.Forms.Button()
        Me.cmdX = New System.Windows.Forms.Button()
        Me.cmdW = New System.Windows.Forms.Button()
        Me.cmdV = New System.Windows.Forms.Button()
        Me.cmdU = New System.Windows.Forms.Button()
        Me.cmdT = New System.Windows.Forms.Button()
        Me.cmdS = New System.Windows.Forms.Button()
        Me.cmdR = New System.Windows.Forms.Button()
        Me.cmdQ = New System.Windows.Forms.Button()
        Me.cmdP = New System.Windows.Forms.Button()
        Me.cmdO = New System.Windows.Forms.Button()
        Me.cmdN = New System.Windows.Forms.Button()
        Me.cmdM = New System.Windows.Forms.Button()
        Me.cmdL = New System.Windows.Forms.Button()
        Me.cmdK = New System.Windows.Forms.Button()
        Me.cmdJ = New System.Windows.Forms.Button()
        Me.cmdI = New System.Windows.Forms.Button()
        Me.cmdH = New System.Windows.Forms.Button()
        Me.cmdG = New System.Windows.Forms.Button()
        Me.cmdF = New System.Windows.Forms.Button()
        Me.cmdE = New System.Windows.Forms.Button()
        Me.cmdD = New System.Windows.Forms.Button()
        Me.cmdC = New System.Windows.Forms.Button()
        Me.cmdB = New System.Windows.Forms.Button()
        Me.cmdA = New System.Windows.Forms.Button()
        Me.txtKey = New System.Windows.Forms.TextBox()
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.pnlBottom.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        Me.pnlNumKey.SuspendLayout()
        Me.pnlButton.SuspendLayout()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.pnlBottom.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlBottom.Controls.Add(Me.lblMsg)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 438)
        Me.pnlBottom.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(817, 41)
        Me.pnlBottom.TabIndex = 1
        '
        'lblMsg
        '
        Me.lblMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMsg.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblMsg.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMsg.Location = New System.Drawing.Point(8, 3)
        Me.lblMsg.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(797, 35)
        Me.lblMsg.TabIndex = 12
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.pnlMain.Controls.Add(Me.pnlNumKey)
        Me.pnlMain.Controls.Add(Me.pnlButton)
        Me.pnlMain.Controls.Add(Me.txtKey)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 0)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(817, 479)
        Me.pnlMain.TabIndex = 3
        '
        'pnlNumKey
        '
        Me.pnlNumKey.Controls.Add(Me.cmdOK)
        Me.pnlNumKey.Controls.Add(Me.cmdExit)
        Me.pnlNumKey.Controls.Add(Me.cmdBack)
        Me.pnlNumKey.Controls.Add(Me.cmdClear)
        Me.pnlNumKey.Controls.Add(Me.cmdNum00)
        Me.pnlNumKey.Controls.Add(Me.cmdNum0)
        Me.pnlNumKey.Controls.Add(Me.cmdNum3)
        Me.pnlNumKey.Controls.Add(Me.cmdNum2)
        Me.pnlNumKey.Controls.Add(Me.cmdNum1)
        Me.pnlNumKey.Controls.Add(Me.cmdNum6)
        Me.pnlNumKey.Controls.Add(Me.cmdNum5)
        Me.pnlNumKey.Controls.Add(Me.cmdNum4)
        Me.pnlNumKey.Controls.Add(Me.cmdNum9)
        Me.pnlNumKey.Controls.Add(Me.cmdNum8)
        Me.pnlNumKey.Controls.Add(Me.cmdNum7)
        Me.pnlNumKey.Location = New System.Drawing.Point(494, 77)
        Me.pnlNumKey.Name = "pnlNumKey"
        Me.pnlNumKey.Size = New System.Drawing.Size(311, 356)
        Me.pnlNumKey.TabIndex = 13
        '
        'cmdOK
        '
        Me.cmdOK.Font = New System.Drawing.Font("新細明體", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdOK.Location = New System.Drawing.Point(239, 181)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(73, 173)
        Me.cmdOK.TabIndex = 32
        Me.cmdOK.Text = "確認"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdExit
        '
        Me.cmdExit.Font = New System.Drawing.Font("新細明體", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdExit.Location = New System.Drawing.Point(238, 92)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(73, 84)
        Me.cmdExit.TabIndex = 31
        Me.cmdExit.Text = "離開"
        Me.cmdExit.UseVisualStyleBackColor = True
        '
        'cmdBack
        '
        Me.cmdBack.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdBack.Location = New System.Drawing.Point(239, 3)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.Size = New System.Drawing.Size(73, 84)
        Me.cmdBack.TabIndex = 30
        Me.cmdBack.Text = "←"
        Me.cmdBack.UseVisualStyleBackColor = True
        '
        'cmdClear
        '
        Me.cmdClear.Font = New System.Drawing.Font("新細明體", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdClear.Location = New System.Drawing.Point(160, 270)
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.Size = New System.Drawing.Size(73, 84)
        Me.cmdClear.TabIndex = 29
        Me.cmdClear.Text = "清除"
        Me.cmdClear.UseVisualStyleBackColor = True
        '
        'cmdNum00
        '
        Me.cmdNum00.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdNum00.Location = New System.Drawing.Point(82, 270)
        Me.cmdNum00.Name = "cmdNum00"
        Me.cmdNum00.Size = New System.Drawing.Size(73, 84)
        Me.cmdNum00.TabIndex = 28
        Me.cmdNum00.Text = "00"
        Me.cmdNum00.UseVisualStyleBackColor = True
        '
        'cmdNum0
        '
        Me.cmdNum0.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdNum0.Location = New System.Drawing.Point(3, 270)
        Me.cmdNum0.Name = "cmdNum0"
        Me.cmdNum0.Size = New System.Drawing.Size(73, 84)
        Me.cmdNum0.TabIndex = 27
        Me.cmdNum0.Text = "0"
        Me.cmdNum0.UseVisualStyleBackColor = True
        '
        'cmdNum3
        '
        Me.cmdNum3.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdNum3.Location = New System.Drawing.Point(160, 181)
        Me.cmdNum3.Name = "cmdNum3"
        Me.cmdNum3.Size = New System.Drawing.Size(73, 84)
        Me.cmdNum3.TabIndex = 26
        Me.cmdNum3.Text = "3"
        Me.cmdNum3.UseVisualStyleBackColor = True
        '
        'cmdNum2
        '
        Me.cmdNum2.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdNum2.Location = New System.Drawing.Point(81, 181)
        Me.cmdNum2.Name = "cmdNum2"
        Me.cmdNum2.Size = New System.Drawing.Size(73, 84)
        Me.cmdNum2.TabIndex = 25
        Me.cmdNum2.Text = "2"
        Me.cmdNum2.UseVisualStyleBackColor = True
        '
        'cmdNum1
        '
        Me.cmdNum1.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdNum1.Location = New System.Drawing.Point(3, 181)
        Me.cmdNum1.Name = "cmdNum1"
        Me.cmdNum1.Size = New System.Drawing.Size(73, 84)
        Me.cmdNum1.TabIndex = 24
        Me.cmdNum1.Text = "1"
        Me.cmdNum1.UseVisualStyleBackColor = True
        '
        'cmdNum6
        '
        Me.cmdNum6.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdNum6.Location = New System.Drawing.Point(160, 92)
        Me.cmdNum6.Name = "cmdNum6"
        Me.cmdNum6.Size = New System.Drawing.Size(73, 84)
        Me.cmdNum6.TabIndex = 23
        Me.cmdNum6.Text = "6"
        Me.cmdNum6.UseVisualStyleBackColor = True
        '
        'cmdNum5
        '
        Me.cmdNum5.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdNum5.Location = New System.Drawing.Point(82, 92)
        Me.cmdNum5.Name = "cmdNum5"
        Me.cmdNum5.Size = New System.Drawing.Size(73, 84)
        Me.cmdNum5.TabIndex = 22
        Me.cmdNum5.Text = "5"
        Me.cmdNum5.UseVisualStyleBackColor = True
        '
        'cmdNum4
        '
        Me.cmdNum4.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdNum4.Location = New System.Drawing.Point(3, 92)
        Me.cmdNum4.Name = "cmdNum4"
        Me.cmdNum4.Size = New System.Drawing.Size(73, 84)
        Me.cmdNum4.TabIndex = 21
        Me.cmdNum4.Text = "4"
        Me.cmdNum4.UseVisualStyleBackColor = True
        '
        'cmdNum9
        '
        Me.cmdNum9.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdNum9.Location = New System.Drawing.Point(160, 3)
        Me.cmdNum9.Name = "cmdNum9"
        Me.cmdNum9.Size = New System.Drawing.Size(73, 84)
        Me.cmdNum9.TabIndex = 20
        Me.cmdNum9.Text = "9"
        Me.cmdNum9.UseVisualStyleBackColor = True
        '
        'cmdNum8
        '
        Me.cmdNum8.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdNum8.Location = New System.Drawing.Point(81, 3)
        Me.cmdNum8.Name = "cmdNum8"
        Me.cmdNum8.Size = New System.Drawing.Size(73, 84)
        Me.cmdNum8.TabIndex = 19
        Me.cmdNum8.Text = "8"
        Me.cmdNum8.UseVisualStyleBackColor = True
        '
        'cmdNum7
        '
        Me.cmdNum7.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdNum7.Location = New System.Drawing.Point(2, 3)
        Me.cmdNum7.Name = "cmdNum7"
        Me.cmdNum7.Size = New System.Drawing.Size(73, 84)
        Me.cmdNum7.TabIndex = 18
        Me.cmdNum7.Text = "7"
        Me.cmdNum7.UseVisualStyleBackColor = True
        '
        'pnlButton
        '
        Me.pnlButton.Controls.Add(Me.cmdKey4)
        Me.pnlButton.Controls.Add(Me.cmdKey3)
        Me.pnlButton.Controls.Add(Me.cmdKey2)
        Me.pnlButton.Controls.Add(Me.cmdKey1)
        Me.pnlButton.Controls.Add(Me.cmdZ)
        Me.pnlButton.Controls.Add(Me.cmdY)
        Me.pnlButton.Controls.Add(Me.cmdX)
        Me.pnlButton.Controls.Add(Me.cmdW)
        Me.pnlButton.Controls.Add(Me.cmdV)
        Me.pnlButton.Controls.Add(Me.cmdU)
        Me.pnlButton.Controls.Add(Me.cmdT)
        Me.pnlButton.Controls.Add(Me.cmdS)
        Me.pnlButton.Controls.Add(Me.cmdR)
        Me.pnlButton.Controls.Add(Me.cmdQ)
        Me.pnlButton.Controls.Add(Me.cmdP)
        Me.pnlButton.Controls.Add(Me.cmdO)
        Me.pnlButton.Controls.Add(Me.cmdN)
        Me.pnlButton.Controls.Add(Me.cmdM)
        Me.pnlButton.Controls.Add(Me.cmdL)
        Me.pnlButton.Controls.Add(Me.cmdK)
        Me.pnlButton.Controls.Add(Me.cmdJ)
        Me.pnlButton.Controls.Add(Me.cmdI)
        Me.pnlButton.Controls.Add(Me.cmdH)
        Me.pnlButton.Controls.Add(Me.cmdG)
        Me.pnlButton.Controls.Add(Me.cmdF)
        Me.pnlButton.Controls.Add(Me.cmdE)
        Me.pnlButton.Controls.Add(Me.cmdD)
        Me.pnlButton.Controls.Add(Me.cmdC)
        Me.pnlButton.Controls.Add(Me.cmdB)
        Me.pnlButton.Controls.Add(Me.cmdA)
        Me.pnlButton.Location = New System.Drawing.Point(9, 77)
        Me.pnlButton.Name = "pnlButton"
        Me.pnlButton.Size = New System.Drawing.Size(482, 359)
        Me.pnlButton.TabIndex = 12
        '
        'cmdKey4
        '
        Me.cmdKey4.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdKey4.Location = New System.Drawing.Point(398, 287)
        Me.cmdKey4.Name = "cmdKey4"
        Me.cmdKey4.Size = New System.Drawing.Size(73, 65)
        Me.cmdKey4.TabIndex = 41
        Me.cmdKey4.Text = "-"
        Me.cmdKey4.UseVisualStyleBackColor = True
        '
        'cmdKey3
        '
        Me.cmdKey3.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdKey3.Location = New System.Drawing.Point(319, 287)
        Me.cmdKey3.Name = "cmdKey3"
        Me.cmdKey3.Size = New System.Drawing.Size(73, 65)
        Me.cmdKey3.TabIndex = 40
        Me.cmdKey3.Text = "."
        Me.cmdKey3.UseVisualStyleBackColor = True
        '
        'cmdKey2
        '
        Me.cmdKey2.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdKey2.Location = New System.Drawing.Point(240, 287)
        Me.cmdKey2.Name = "cmdKey2"
        Me.cmdKey2.Size = New System.Drawing.Size(73, 65)
        Me.cmdKey2.TabIndex = 39
        Me.cmdKey2.Text = "/"
        Me.cmdKey2.UseVisualStyleBackColor = True
        '
        'cmdKey1
        '
        Me.cmdKey1.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdKey1.Location = New System.Drawing.Point(161, 287)
        Me.cmdKey1.Name = "cmdKey1"
        Me.cmdKey1.Size = New System.Drawing.Size(73, 65)
        Me.cmdKey1.TabIndex = 38
        Me.cmdKey1.Text = "%"
        Me.cmdKey1.UseVisualStyleBackColor = True
        '
        'cmdZ
        '
        Me.cmdZ.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdZ.Location = New System.Drawing.Point(82, 287)
        Me.cmdZ.Name = "cmdZ"
        Me.cmdZ.Size = New System.Drawing.Size(73, 65)
        Me.cmdZ.TabIndex = 37
        Me.cmdZ.Text = "Z"
        Me.cmdZ.UseVisualStyleBackColor = True
        '
        'cmdY
        '
        Me.cmdY.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdY.Location = New System.Drawing.Point(3, 287)
        Me.cmdY.Name = "cmdY"
        Me.cmdY.Size = New System.Drawing.Size(73, 65)
        Me.cmdY.TabIndex = 36
        Me.cmdY.Text = "Y"
        Me.cmdY.UseVisualStyleBackColor = True
        '
        'cmdX
        '
        Me.cmdX.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdX.Location = New System.Drawing.Point(398, 216)
        Me.cmdX.Name = "cmdX"
        Me.cmdX.Size = New System.Drawing.Size(73, 65)
        Me.cmdX.TabIndex = 35
        Me.cmdX.Text = "X"
        Me.cmdX.UseVisualStyleBackColor = True
        '
        'cmdW
        '
        Me.cmdW.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdW.Location = New System.Drawing.Point(319, 216)
        Me.cmdW.Name = "cmdW"
        Me.cmdW.Size = New System.Drawing.Size(73, 65)
        Me.cmdW.TabIndex = 34
        Me.cmdW.Text = "W"
        Me.cmdW.UseVisualStyleBackColor = True
        '
        'cmdV
        '
        Me.cmdV.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdV.Location = New System.Drawing.Point(240, 216)
        Me.cmdV.Name = "cmdV"
        Me.cmdV.Size = New System.Drawing.Size(73, 65)
        Me.cmdV.TabIndex = 33
        Me.cmdV.Text = "V"
        Me.cmdV.UseVisualStyleBackColor = True
        '
        'cmdU
        '
        Me.cmdU.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdU.Location = New System.Drawing.Point(161, 216)
        Me.cmdU.Name = "cmdU"
        Me.cmdU.Size = New System.Drawing.Size(73, 65)
        Me.cmdU.TabIndex = 32
        Me.cmdU.Text = "U"
        Me.cmdU.UseVisualStyleBackColor = True
        '
        'cmdT
        '
        Me.cmdT.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdT.Location = New System.Drawing.Point(82, 216)
        Me.cmdT.Name = "cmdT"
        Me.cmdT.Size = New System.Drawing.Size(73, 65)
        Me.cmdT.TabIndex = 31
        Me.cmdT.Text = "T"
        Me.cmdT.UseVisualStyleBackColor = True
        '
        'cmdS
        '
        Me.cmdS.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdS.Location = New System.Drawing.Point(3, 216)
        Me.cmdS.Name = "cmdS"
        Me.cmdS.Size = New System.Drawing.Size(73, 65)
        Me.cmdS.TabIndex = 30
        Me.cmdS.Text = "S"
        Me.cmdS.UseVisualStyleBackColor = True
        '
        'cmdR
        '
        Me.cmdR.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdR.Location = New System.Drawing.Point(398, 145)
        Me.cmdR.Name = "cmdR"
        Me.cmdR.Size = New System.Drawing.Size(73, 65)
        Me.cmdR.TabIndex = 29
        Me.cmdR.Text = "R"
        Me.cmdR.UseVisualStyleBackColor = True
        '
        'cmdQ
        '
        Me.cmdQ.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdQ.Location = New System.Drawing.Point(319, 145)
        Me.cmdQ.Name = "cmdQ"
        Me.cmdQ.Size = New System.Drawing.Size(73, 65)
        Me.cmdQ.TabIndex = 28
        Me.cmdQ.Text = "Q"
        Me.cmdQ.UseVisualStyleBackColor = True
        '
        'cmdP
        '
        Me.cmdP.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdP.Location = New System.Drawing.Point(240, 145)
        Me.cmdP.Name = "cmdP"
        Me.cmdP.Size = New System.Drawing.Size(73, 65)
        Me.cmdP.TabIndex = 27
        Me.cmdP.Text = "P"
        Me.cmdP.UseVisualStyleBackColor = True
        '
        'cmdO
        '
        Me.cmdO.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdO.Location = New System.Drawing.Point(161, 145)
        Me.cmdO.Name = "cmdO"
        Me.cmdO.Size = New System.Drawing.Size(73, 65)
        Me.cmdO.TabIndex = 26
        Me.cmdO.Text = "O"
        Me.cmdO.UseVisualStyleBackColor = True
        '
        'cmdN
        '
        Me.cmdN.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdN.Location = New System.Drawing.Point(82, 145)
        Me.cmdN.Name = "cmdN"
        Me.cmdN.Size = New System.Drawing.Size(73, 65)
        Me.cmdN.TabIndex = 25
        Me.cmdN.Text = "N"
        Me.cmdN.UseVisualStyleBackColor = True
        '
        'cmdM
        '
        Me.cmdM.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdM.Location = New System.Drawing.Point(3, 145)
        Me.cmdM.Name = "cmdM"
        Me.cmdM.Size = New System.Drawing.Size(73, 65)
        Me.cmdM.TabIndex = 24
        Me.cmdM.Text = "M"
        Me.cmdM.UseVisualStyleBackColor = True
        '
        'cmdL
        '
        Me.cmdL.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdL.Location = New System.Drawing.Point(398, 74)
        Me.cmdL.Name = "cmdL"
        Me.cmdL.Size = New System.Drawing.Size(73, 65)
        Me.cmdL.TabIndex = 23
        Me.cmdL.Text = "L"
        Me.cmdL.UseVisualStyleBackColor = True
        '
        'cmdK
        '
        Me.cmdK.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdK.Location = New System.Drawing.Point(319, 74)
        Me.cmdK.Name = "cmdK"
        Me.cmdK.Size = New System.Drawing.Size(73, 65)
        Me.cmdK.TabIndex = 22
        Me.cmdK.Text = "K"
        Me.cmdK.UseVisualStyleBackColor = True
        '
        'cmdJ
        '
        Me.cmdJ.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdJ.Location = New System.Drawing.Point(240, 74)
        Me.cmdJ.Name = "cmdJ"
        Me.cmdJ.Size = New System.Drawing.Size(73, 65)
        Me.cmdJ.TabIndex = 21
        Me.cmdJ.Text = "J"
        Me.cmdJ.UseVisualStyleBackColor = True
        '
        'cmdI
        '
        Me.cmdI.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdI.Location = New System.Drawing.Point(161, 74)
        Me.cmdI.Name = "cmdI"
        Me.cmdI.Size = New System.Drawing.Size(73, 65)
        Me.cmdI.TabIndex = 20
        Me.cmdI.Text = "I"
        Me.cmdI.UseVisualStyleBackColor = True
        '
        'cmdH
        '
        Me.cmdH.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdH.Location = New System.Drawing.Point(82, 74)
        Me.cmdH.Name = "cmdH"
        Me.cmdH.Size = New System.Drawing.Size(73, 65)
        Me.cmdH.TabIndex = 19
        Me.cmdH.Text = "H"
        Me.cmdH.UseVisualStyleBackColor = True
        '
        'cmdG
        '
        Me.cmdG.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdG.Location = New System.Drawing.Point(3, 74)
        Me.cmdG.Name = "cmdG"
        Me.cmdG.Size = New System.Drawing.Size(73, 65)
        Me.cmdG.TabIndex = 18
        Me.cmdG.Text = "G"
        Me.cmdG.UseVisualStyleBackColor = True
        '
        'cmdF
        '
        Me.cmdF.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdF.Location = New System.Drawing.Point(398, 3)
        Me.cmdF.Name = "cmdF"
        Me.cmdF.Size = New System.Drawing.Size(73, 65)
        Me.cmdF.TabIndex = 17
        Me.cmdF.Text = "F"
        Me.cmdF.UseVisualStyleBackColor = True
        '
        'cmdE
        '
        Me.cmdE.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdE.Location = New System.Drawing.Point(319, 3)
        Me.cmdE.Name = "cmdE"
        Me.cmdE.Size = New System.Drawing.Size(73, 65)
        Me.cmdE.TabIndex = 16
        Me.cmdE.Text = "E"
        Me.cmdE.UseVisualStyleBackColor = True
        '
        'cmdD
        '
        Me.cmdD.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdD.Location = New System.Drawing.Point(240, 3)
        Me.cmdD.Name = "cmdD"
        Me.cmdD.Size = New System.Drawing.Size(73, 65)
        Me.cmdD.TabIndex = 15
        Me.cmdD.Text = "D"
        Me.cmdD.UseVisualStyleBackColor = True
        '
        'cmdC
        '
        Me.cmdC.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdC.Location = New System.Drawing.Point(161, 3)
        Me.cmdC.Name = "cmdC"
        Me.cmdC.Size = New System.Drawing.Size(73, 65)
        Me.cmdC.TabIndex = 14
        Me.cmdC.Text = "C"
        Me.cmdC.UseVisualStyleBackColor = True
        '
        'cmdB
        '
        Me.cmdB.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdB.Location = New System.Drawing.Point(82, 3)
        Me.cmdB.Name = "cmdB"
        Me.cmdB.Size = New System.Drawing.Size(73, 65)
        Me.cmdB.TabIndex = 13
        Me.cmdB.Text = "B"
        Me.cmdB.UseVisualStyleBackColor = True
        '
        'cmdA
        '
        Me.cmdA.Font = New System.Drawing.Font("新細明體", 21.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdA.Location = New System.Drawing.Point(3, 3)
        Me.cmdA.Name = "cmdA"
        Me.cmdA.Size = New System.Drawing.Size(73, 65)
        Me.cmdA.TabIndex = 12
        Me.cmdA.Text = "A"
        Me.cmdA.UseVisualStyleBackColor = True
        '
        'txtKey
        '
        Me.txtKey.Font = New System.Drawing.Font("新細明體", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.txtKey.Location = New System.Drawing.Point(187, 6)
        Me.txtKey.MaxLength = 24
        Me.txtKey.Name = "txtKey"
        Me.txtKey.Size = New System.Drawing.Size(619, 65)
        Me.txtKey.TabIndex = 0
        Me.txtKey.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'C1SizerLight1
        '
        Me.C1SizerLight1.SetAutoResize(Me, True)
        '
        'fmANumKey
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(817, 479)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.pnlMain)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimizeBox = False
        Me.Name = "fmANumKey"
        ' Manual: RBottomForm in Load places the form (Mono centers a CenterScreen form after Load).
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "fmANumKey"
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        Me.pnlNumKey.ResumeLayout(False)
        Me.pnlButton.ResumeLayout(False)
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents C1SizerLight1 As C1.Win.C1Sizer.C1SizerLight
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents pnlButton As System.Windows.Forms.Panel
    Friend WithEvents cmdA As System.Windows.Forms.Button
    Friend WithEvents txtKey As TextBox
    Friend WithEvents pnlNumKey As Panel
    Friend WithEvents cmdOK As Button
    Friend WithEvents cmdExit As Button
    Friend WithEvents cmdBack As Button
    Friend WithEvents cmdClear As Button
    Friend WithEvents cmdNum00 As Button
    Friend WithEvents cmdNum0 As Button
    Friend WithEvents cmdNum3 As Button
    Friend WithEvents cmdNum2 As Button
    Friend WithEvents cmdNum1 As Button
    Friend WithEvents cmdNum6 As Button
    Friend WithEvents cmdNum5 As Button
    Friend WithEvents cmdNum4 As Button
    Friend WithEvents cmdNum9 As Button
    Friend WithEvents cmdNum8 As Button
    Friend WithEvents cmdNum7 As Button
    Friend WithEvents cmdKey4 As Button
    Friend WithEvents cmdKey3 As Button
    Friend WithEvents cmdKey2 As Button
    Friend WithEvents cmdKey1 As Button
    Friend WithEvents cmdZ As Button
    Friend WithEvents cmdY As Button
    Friend WithEvents cmdX As Button
    Friend WithEvents cmdW As Button
    Friend WithEvents cmdV As Button
    Friend WithEvents cmdU As Button
    Friend WithEvents cmdT As Button
    Friend WithEvents cmdS As Button
    Friend WithEvents cmdR As Button
    Friend WithEvents cmdQ As Button
    Friend WithEvents cmdP As Button
    Friend WithEvents cmdO As Button
    Friend WithEvents cmdN As Button
    Friend WithEvents cmdM As Button
    Friend WithEvents cmdL As Button
    Friend WithEvents cmdK As Button
    Friend WithEvents cmdJ As Button
    Friend WithEvents cmdI As Button
    Friend WithEvents cmdH As Button
    Friend WithEvents cmdG As Button
    Friend WithEvents cmdF As Button
    Friend WithEvents cmdE As Button
    Friend WithEvents cmdD As Button
    Friend WithEvents cmdC As Button
    Friend WithEvents cmdB As Button
End Class
