Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lbltimeoutsendrecv = New System.Windows.Forms.Label()
        Me.txttimeoutsendrecv = New System.Windows.Forms.TextBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.chkupdatesend = New System.Windows.Forms.CheckBox()
        Me.lblsendrecvtrans = New System.Windows.Forms.Label()
        Me.optallsend = New System.Windows.Forms.RadioButton()
        Me.optinsertsend = New System.Windows.Forms.RadioButton()
        Me.btnsend = New System.Windows.Forms.Button()
        Me.btnrecv = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.chkupdaterecv = New System.Windows.Forms.CheckBox()
        Me.lblsendrecvdef = New System.Windows.Forms.Label()
        Me.optallrecv = New System.Windows.Forms.RadioButton()
        Me.optinsertrecv = New System.Windows.Forms.RadioButton()
        Me.chkrecvmaindet = New System.Windows.Forms.CheckBox()
        Me.txtmsgrecv = New System.Windows.Forms.TextBox()
        Me.Timersend = New System.Windows.Forms.Timer(Me.components)
        Me.txtmsgsend = New System.Windows.Forms.TextBox()
        Me.chkautosend = New System.Windows.Forms.CheckBox()
        Me.lblinterevalrecv = New System.Windows.Forms.Label()
        Me.txtinterevalrecv = New System.Windows.Forms.TextBox()
        Me.chkautorcv = New System.Windows.Forms.CheckBox()
        Me.Timerrecv = New System.Windows.Forms.Timer(Me.components)
        Me.chkrecvupdatemain = New System.Windows.Forms.CheckBox()
        Me.chkusebulkrecv = New System.Windows.Forms.CheckBox()
        Me.lblnumupdatedversion = New System.Windows.Forms.Label()
        Me.cmdsaveopt = New System.Windows.Forms.Button()
        Me.btnrecvconfig = New System.Windows.Forms.Button()
        Me.chkrcvdatebranch = New System.Windows.Forms.CheckBox()
        Me.chk_recv_users = New System.Windows.Forms.CheckBox()
        Me.txtmsg = New System.Windows.Forms.TextBox()
        Me.chksenddatebranch = New System.Windows.Forms.CheckBox()
        Me.lblinterevalsend = New System.Windows.Forms.Label()
        Me.txtinterevalsend = New System.Windows.Forms.TextBox()
        Me.idbranch = New System.Windows.Forms.Label()
        Me.btndelperson = New System.Windows.Forms.Button()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lbltimeoutsendrecv
        '
        Me.lbltimeoutsendrecv.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lbltimeoutsendrecv.Location = New System.Drawing.Point(749, 185)
        Me.lbltimeoutsendrecv.Name = "lbltimeoutsendrecv"
        Me.lbltimeoutsendrecv.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.lbltimeoutsendrecv.Size = New System.Drawing.Size(124, 22)
        Me.lbltimeoutsendrecv.TabIndex = 1053
        Me.lbltimeoutsendrecv.Text = "مهلة الارسال والاستقبال"
        '
        'txttimeoutsendrecv
        '
        Me.txttimeoutsendrecv.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold)
        Me.txttimeoutsendrecv.Location = New System.Drawing.Point(689, 183)
        Me.txttimeoutsendrecv.MaxLength = 25
        Me.txttimeoutsendrecv.Name = "txttimeoutsendrecv"
        Me.txttimeoutsendrecv.Size = New System.Drawing.Size(54, 26)
        Me.txttimeoutsendrecv.TabIndex = 1052
        Me.txttimeoutsendrecv.Text = "120"
        Me.txttimeoutsendrecv.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.chkupdatesend)
        Me.Panel2.Controls.Add(Me.lblsendrecvtrans)
        Me.Panel2.Controls.Add(Me.optallsend)
        Me.Panel2.Controls.Add(Me.optinsertsend)
        Me.Panel2.Location = New System.Drawing.Point(527, 351)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.Panel2.Size = New System.Drawing.Size(350, 32)
        Me.Panel2.TabIndex = 1054
        '
        'chkupdatesend
        '
        Me.chkupdatesend.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkupdatesend.Location = New System.Drawing.Point(68, 7)
        Me.chkupdatesend.Name = "chkupdatesend"
        Me.chkupdatesend.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkupdatesend.Size = New System.Drawing.Size(109, 19)
        Me.chkupdatesend.TabIndex = 1090
        Me.chkupdatesend.Text = "ارسال التعديلات"
        Me.chkupdatesend.UseVisualStyleBackColor = True
        '
        'lblsendrecvtrans
        '
        Me.lblsendrecvtrans.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblsendrecvtrans.Location = New System.Drawing.Point(246, 6)
        Me.lblsendrecvtrans.Name = "lblsendrecvtrans"
        Me.lblsendrecvtrans.Size = New System.Drawing.Size(96, 19)
        Me.lblsendrecvtrans.TabIndex = 1044
        Me.lblsendrecvtrans.Text = "ارسال العمليات"
        '
        'optallsend
        '
        Me.optallsend.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.optallsend.Location = New System.Drawing.Point(0, 6)
        Me.optallsend.Name = "optallsend"
        Me.optallsend.Size = New System.Drawing.Size(60, 23)
        Me.optallsend.TabIndex = 4
        Me.optallsend.Text = "الكل"
        Me.optallsend.UseVisualStyleBackColor = True
        '
        'optinsertsend
        '
        Me.optinsertsend.Checked = True
        Me.optinsertsend.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.optinsertsend.Location = New System.Drawing.Point(162, 6)
        Me.optinsertsend.Name = "optinsertsend"
        Me.optinsertsend.Size = New System.Drawing.Size(81, 21)
        Me.optinsertsend.TabIndex = 2
        Me.optinsertsend.TabStop = True
        Me.optinsertsend.Text = "الجديدة"
        Me.optinsertsend.UseVisualStyleBackColor = True
        '
        'btnsend
        '
        Me.btnsend.BackColor = System.Drawing.SystemColors.Control
        Me.btnsend.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btnsend.ForeColor = System.Drawing.Color.Black
        Me.btnsend.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.btnsend.Location = New System.Drawing.Point(338, 351)
        Me.btnsend.Name = "btnsend"
        Me.btnsend.Size = New System.Drawing.Size(183, 30)
        Me.btnsend.TabIndex = 1055
        Me.btnsend.Text = "ارسال الى المركز الرئيسى"
        Me.btnsend.UseVisualStyleBackColor = False
        '
        'btnrecv
        '
        Me.btnrecv.BackColor = System.Drawing.SystemColors.Control
        Me.btnrecv.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btnrecv.ForeColor = System.Drawing.Color.Black
        Me.btnrecv.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.btnrecv.Location = New System.Drawing.Point(340, 222)
        Me.btnrecv.Name = "btnrecv"
        Me.btnrecv.Size = New System.Drawing.Size(183, 30)
        Me.btnrecv.TabIndex = 1056
        Me.btnrecv.Text = "استقبال من المركز الرئيسى"
        Me.btnrecv.UseVisualStyleBackColor = False
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.chkupdaterecv)
        Me.Panel1.Controls.Add(Me.lblsendrecvdef)
        Me.Panel1.Controls.Add(Me.optallrecv)
        Me.Panel1.Controls.Add(Me.optinsertrecv)
        Me.Panel1.Location = New System.Drawing.Point(529, 222)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.Panel1.Size = New System.Drawing.Size(350, 32)
        Me.Panel1.TabIndex = 1057
        '
        'chkupdaterecv
        '
        Me.chkupdaterecv.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkupdaterecv.Location = New System.Drawing.Point(68, 7)
        Me.chkupdaterecv.Name = "chkupdaterecv"
        Me.chkupdaterecv.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkupdaterecv.Size = New System.Drawing.Size(109, 19)
        Me.chkupdaterecv.TabIndex = 1089
        Me.chkupdaterecv.Text = "استقبال التعديلات"
        Me.chkupdaterecv.UseVisualStyleBackColor = True
        '
        'lblsendrecvdef
        '
        Me.lblsendrecvdef.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblsendrecvdef.Location = New System.Drawing.Point(246, 7)
        Me.lblsendrecvdef.Name = "lblsendrecvdef"
        Me.lblsendrecvdef.Size = New System.Drawing.Size(96, 19)
        Me.lblsendrecvdef.TabIndex = 1044
        Me.lblsendrecvdef.Text = "استقبال التعريفات"
        '
        'optallrecv
        '
        Me.optallrecv.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.optallrecv.Location = New System.Drawing.Point(0, 7)
        Me.optallrecv.Name = "optallrecv"
        Me.optallrecv.Size = New System.Drawing.Size(60, 19)
        Me.optallrecv.TabIndex = 4
        Me.optallrecv.Text = "الكل"
        Me.optallrecv.UseVisualStyleBackColor = True
        Me.optallrecv.Visible = False
        '
        'optinsertrecv
        '
        Me.optinsertrecv.Checked = True
        Me.optinsertrecv.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.optinsertrecv.Location = New System.Drawing.Point(181, 7)
        Me.optinsertrecv.Name = "optinsertrecv"
        Me.optinsertrecv.Size = New System.Drawing.Size(62, 19)
        Me.optinsertrecv.TabIndex = 2
        Me.optinsertrecv.TabStop = True
        Me.optinsertrecv.Text = "الجديدة"
        Me.optinsertrecv.UseVisualStyleBackColor = True
        '
        'chkrecvmaindet
        '
        Me.chkrecvmaindet.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkrecvmaindet.Location = New System.Drawing.Point(363, 131)
        Me.chkrecvmaindet.Name = "chkrecvmaindet"
        Me.chkrecvmaindet.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkrecvmaindet.Size = New System.Drawing.Size(520, 23)
        Me.chkrecvmaindet.TabIndex = 1059
        Me.chkrecvmaindet.Text = "استقبال التعديلات فى تفاصيل خيارات الصنف مثل التحقق من الرصيد وتاريخ الصلاحية و" &
    "نسب الخصم..."
        Me.chkrecvmaindet.UseVisualStyleBackColor = True
        '
        'txtmsgrecv
        '
        Me.txtmsgrecv.AllowDrop = True
        Me.txtmsgrecv.BackColor = System.Drawing.SystemColors.Control
        Me.txtmsgrecv.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtmsgrecv.Font = New System.Drawing.Font("Times New Roman", 12.75!, System.Drawing.FontStyle.Bold)
        Me.txtmsgrecv.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtmsgrecv.Location = New System.Drawing.Point(12, 257)
        Me.txtmsgrecv.Multiline = True
        Me.txtmsgrecv.Name = "txtmsgrecv"
        Me.txtmsgrecv.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtmsgrecv.Size = New System.Drawing.Size(885, 89)
        Me.txtmsgrecv.TabIndex = 1063
        Me.txtmsgrecv.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Timersend
        '
        Me.Timersend.Enabled = True
        Me.Timersend.Interval = 10000
        '
        'txtmsgsend
        '
        Me.txtmsgsend.AllowDrop = True
        Me.txtmsgsend.BackColor = System.Drawing.SystemColors.Control
        Me.txtmsgsend.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtmsgsend.Font = New System.Drawing.Font("Times New Roman", 12.75!, System.Drawing.FontStyle.Bold)
        Me.txtmsgsend.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtmsgsend.Location = New System.Drawing.Point(12, 391)
        Me.txtmsgsend.Multiline = True
        Me.txtmsgsend.Name = "txtmsgsend"
        Me.txtmsgsend.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtmsgsend.Size = New System.Drawing.Size(885, 110)
        Me.txtmsgsend.TabIndex = 1064
        Me.txtmsgsend.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkautosend
        '
        Me.chkautosend.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkautosend.Location = New System.Drawing.Point(214, 358)
        Me.chkautosend.Name = "chkautosend"
        Me.chkautosend.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkautosend.Size = New System.Drawing.Size(113, 21)
        Me.chkautosend.TabIndex = 1065
        Me.chkautosend.Text = "ارسال تلقائى"
        Me.chkautosend.UseVisualStyleBackColor = True
        '
        'lblinterevalrecv
        '
        Me.lblinterevalrecv.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblinterevalrecv.Location = New System.Drawing.Point(540, 185)
        Me.lblinterevalrecv.Name = "lblinterevalrecv"
        Me.lblinterevalrecv.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.lblinterevalrecv.Size = New System.Drawing.Size(144, 22)
        Me.lblinterevalrecv.TabIndex = 1067
        Me.lblinterevalrecv.Text = " اعادة الاستقبال كل ملى ثانية"
        '
        'txtinterevalrecv
        '
        Me.txtinterevalrecv.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold)
        Me.txtinterevalrecv.Location = New System.Drawing.Point(438, 183)
        Me.txtinterevalrecv.MaxLength = 25
        Me.txtinterevalrecv.Name = "txtinterevalrecv"
        Me.txtinterevalrecv.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtinterevalrecv.Size = New System.Drawing.Size(100, 26)
        Me.txtinterevalrecv.TabIndex = 1066
        Me.txtinterevalrecv.Text = "10000"
        Me.txtinterevalrecv.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkautorcv
        '
        Me.chkautorcv.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkautorcv.Location = New System.Drawing.Point(216, 227)
        Me.chkautorcv.Name = "chkautorcv"
        Me.chkautorcv.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkautorcv.Size = New System.Drawing.Size(113, 21)
        Me.chkautorcv.TabIndex = 1068
        Me.chkautorcv.Text = "استقبال تلقائى"
        Me.chkautorcv.UseVisualStyleBackColor = True
        '
        'Timerrecv
        '
        Me.Timerrecv.Enabled = True
        Me.Timerrecv.Interval = 10000
        '
        'chkrecvupdatemain
        '
        Me.chkrecvupdatemain.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkrecvupdatemain.Location = New System.Drawing.Point(186, 131)
        Me.chkrecvupdatemain.Name = "chkrecvupdatemain"
        Me.chkrecvupdatemain.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkrecvupdatemain.Size = New System.Drawing.Size(192, 23)
        Me.chkrecvupdatemain.TabIndex = 1069
        Me.chkrecvupdatemain.Text = "استقبال التعديل فى اسم الصنف"
        Me.chkrecvupdatemain.UseVisualStyleBackColor = True
        '
        'chkusebulkrecv
        '
        Me.chkusebulkrecv.Checked = True
        Me.chkusebulkrecv.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkusebulkrecv.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkusebulkrecv.Location = New System.Drawing.Point(105, 153)
        Me.chkusebulkrecv.Name = "chkusebulkrecv"
        Me.chkusebulkrecv.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkusebulkrecv.Size = New System.Drawing.Size(109, 23)
        Me.chkusebulkrecv.TabIndex = 1070
        Me.chkusebulkrecv.Text = "استقبال اسرع"
        Me.chkusebulkrecv.UseVisualStyleBackColor = True
        Me.chkusebulkrecv.Visible = False
        '
        'lblnumupdatedversion
        '
        Me.lblnumupdatedversion.BackColor = System.Drawing.SystemColors.Control
        Me.lblnumupdatedversion.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblnumupdatedversion.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblnumupdatedversion.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblnumupdatedversion.Location = New System.Drawing.Point(10, 17)
        Me.lblnumupdatedversion.Name = "lblnumupdatedversion"
        Me.lblnumupdatedversion.Size = New System.Drawing.Size(53, 28)
        Me.lblnumupdatedversion.TabIndex = 1083
        Me.lblnumupdatedversion.Text = "915"
        Me.lblnumupdatedversion.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdsaveopt
        '
        Me.cmdsaveopt.BackColor = System.Drawing.SystemColors.Control
        Me.cmdsaveopt.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold)
        Me.cmdsaveopt.ForeColor = System.Drawing.Color.Black
        Me.cmdsaveopt.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.cmdsaveopt.Location = New System.Drawing.Point(145, 151)
        Me.cmdsaveopt.Name = "cmdsaveopt"
        Me.cmdsaveopt.Size = New System.Drawing.Size(118, 28)
        Me.cmdsaveopt.TabIndex = 1084
        Me.cmdsaveopt.Text = "حفظ ملف الاعدادت"
        Me.cmdsaveopt.UseVisualStyleBackColor = False
        '
        'btnrecvconfig
        '
        Me.btnrecvconfig.BackColor = System.Drawing.SystemColors.Control
        Me.btnrecvconfig.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btnrecvconfig.ForeColor = System.Drawing.Color.Black
        Me.btnrecvconfig.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.btnrecvconfig.Location = New System.Drawing.Point(289, 14)
        Me.btnrecvconfig.Name = "btnrecvconfig"
        Me.btnrecvconfig.Size = New System.Drawing.Size(232, 30)
        Me.btnrecvconfig.TabIndex = 1087
        Me.btnrecvconfig.Text = "استقبال تهيئة الفروع من المركز الرئيسى"
        Me.btnrecvconfig.UseVisualStyleBackColor = False
        '
        'chkrcvdatebranch
        '
        Me.chkrcvdatebranch.Checked = True
        Me.chkrcvdatebranch.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkrcvdatebranch.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkrcvdatebranch.Location = New System.Drawing.Point(582, 3)
        Me.chkrcvdatebranch.Name = "chkrcvdatebranch"
        Me.chkrcvdatebranch.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkrcvdatebranch.Size = New System.Drawing.Size(301, 23)
        Me.chkrcvdatebranch.TabIndex = 1086
        Me.chkrcvdatebranch.Text = "استقبال بيانات الفروع والفترة الزمنية المسجلة من الرئيسى"
        Me.chkrcvdatebranch.UseVisualStyleBackColor = True
        '
        'chk_recv_users
        '
        Me.chk_recv_users.Checked = True
        Me.chk_recv_users.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_recv_users.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chk_recv_users.Location = New System.Drawing.Point(582, 32)
        Me.chk_recv_users.Name = "chk_recv_users"
        Me.chk_recv_users.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chk_recv_users.Size = New System.Drawing.Size(301, 21)
        Me.chk_recv_users.TabIndex = 1085
        Me.chk_recv_users.Text = "واستقبال كلمات السر والصلاحيات"
        Me.chk_recv_users.UseVisualStyleBackColor = True
        '
        'txtmsg
        '
        Me.txtmsg.AllowDrop = True
        Me.txtmsg.BackColor = System.Drawing.SystemColors.Control
        Me.txtmsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtmsg.Font = New System.Drawing.Font("Times New Roman", 12.75!, System.Drawing.FontStyle.Bold)
        Me.txtmsg.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtmsg.Location = New System.Drawing.Point(12, 57)
        Me.txtmsg.Multiline = True
        Me.txtmsg.Name = "txtmsg"
        Me.txtmsg.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtmsg.Size = New System.Drawing.Size(882, 64)
        Me.txtmsg.TabIndex = 1088
        Me.txtmsg.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chksenddatebranch
        '
        Me.chksenddatebranch.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chksenddatebranch.Location = New System.Drawing.Point(107, 357)
        Me.chksenddatebranch.Name = "chksenddatebranch"
        Me.chksenddatebranch.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chksenddatebranch.Size = New System.Drawing.Size(113, 21)
        Me.chksenddatebranch.TabIndex = 1089
        Me.chksenddatebranch.Text = "ارسال بيانات الفرع"
        Me.chksenddatebranch.UseVisualStyleBackColor = True
        '
        'lblinterevalsend
        '
        Me.lblinterevalsend.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblinterevalsend.Location = New System.Drawing.Point(258, 185)
        Me.lblinterevalsend.Name = "lblinterevalsend"
        Me.lblinterevalsend.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.lblinterevalsend.Size = New System.Drawing.Size(144, 22)
        Me.lblinterevalsend.TabIndex = 1091
        Me.lblinterevalsend.Text = " اعادة الارسال كل ملى ثانية"
        '
        'txtinterevalsend
        '
        Me.txtinterevalsend.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold)
        Me.txtinterevalsend.Location = New System.Drawing.Point(152, 183)
        Me.txtinterevalsend.MaxLength = 25
        Me.txtinterevalsend.Name = "txtinterevalsend"
        Me.txtinterevalsend.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtinterevalsend.Size = New System.Drawing.Size(100, 26)
        Me.txtinterevalsend.TabIndex = 1090
        Me.txtinterevalsend.Text = "10000"
        Me.txtinterevalsend.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'idbranch
        '
        Me.idbranch.BackColor = System.Drawing.SystemColors.Control
        Me.idbranch.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.idbranch.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.idbranch.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.idbranch.Location = New System.Drawing.Point(77, 17)
        Me.idbranch.Name = "idbranch"
        Me.idbranch.Size = New System.Drawing.Size(53, 28)
        Me.idbranch.TabIndex = 1092
        Me.idbranch.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btndelperson
        '
        Me.btndelperson.BackColor = System.Drawing.SystemColors.Control
        Me.btndelperson.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btndelperson.ForeColor = System.Drawing.Color.Black
        Me.btndelperson.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.btndelperson.Location = New System.Drawing.Point(12, 120)
        Me.btndelperson.Name = "btndelperson"
        Me.btndelperson.Size = New System.Drawing.Size(118, 129)
        Me.btndelperson.TabIndex = 1093
        Me.btndelperson.Text = "مسح الاشخاص التى تخص الفرع فى المركز ومسح الاشخاص ماعدا مايخص الفرع فى الفرع "
        Me.btndelperson.UseVisualStyleBackColor = False
        Me.btndelperson.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(908, 505)
        Me.Controls.Add(Me.btndelperson)
        Me.Controls.Add(Me.idbranch)
        Me.Controls.Add(Me.lblinterevalsend)
        Me.Controls.Add(Me.txtinterevalsend)
        Me.Controls.Add(Me.chksenddatebranch)
        Me.Controls.Add(Me.txtmsg)
        Me.Controls.Add(Me.btnrecvconfig)
        Me.Controls.Add(Me.chkrcvdatebranch)
        Me.Controls.Add(Me.chk_recv_users)
        Me.Controls.Add(Me.cmdsaveopt)
        Me.Controls.Add(Me.lblnumupdatedversion)
        Me.Controls.Add(Me.chkusebulkrecv)
        Me.Controls.Add(Me.chkrecvupdatemain)
        Me.Controls.Add(Me.chkautorcv)
        Me.Controls.Add(Me.lblinterevalrecv)
        Me.Controls.Add(Me.txtinterevalrecv)
        Me.Controls.Add(Me.chkautosend)
        Me.Controls.Add(Me.txtmsgsend)
        Me.Controls.Add(Me.txtmsgrecv)
        Me.Controls.Add(Me.chkrecvmaindet)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btnrecv)
        Me.Controls.Add(Me.btnsend)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.lbltimeoutsendrecv)
        Me.Controls.Add(Me.txttimeoutsendrecv)
        Me.KeyPreview = True
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.Panel2.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbltimeoutsendrecv As System.Windows.Forms.Label
    Friend WithEvents txttimeoutsendrecv As System.Windows.Forms.TextBox
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents lblsendrecvtrans As System.Windows.Forms.Label
    Friend WithEvents optallsend As System.Windows.Forms.RadioButton
    Friend WithEvents optinsertsend As System.Windows.Forms.RadioButton
    Friend WithEvents btnsend As System.Windows.Forms.Button
    Friend WithEvents btnrecv As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblsendrecvdef As System.Windows.Forms.Label
    Friend WithEvents optallrecv As System.Windows.Forms.RadioButton
    Friend WithEvents optinsertrecv As RadioButton
    Friend WithEvents chkrecvmaindet As CheckBox
    Friend WithEvents txtmsgrecv As TextBox
    Friend WithEvents Timersend As Timer
    Friend WithEvents txtmsgsend As TextBox
    Friend WithEvents chkautosend As CheckBox
    Friend WithEvents lblinterevalrecv As Label
    Friend WithEvents txtinterevalrecv As TextBox
    Friend WithEvents chkautorcv As CheckBox
    Friend WithEvents Timerrecv As Timer
    Friend WithEvents chkrecvupdatemain As CheckBox
    Friend WithEvents chkusebulkrecv As CheckBox
    Friend WithEvents lblnumupdatedversion As Label
    Friend WithEvents cmdsaveopt As Button
    Friend WithEvents btnrecvconfig As Button
    Friend WithEvents chkrcvdatebranch As CheckBox
    Friend WithEvents chk_recv_users As CheckBox
    Friend WithEvents txtmsg As TextBox
    Friend WithEvents chkupdaterecv As CheckBox
    Friend WithEvents chkupdatesend As CheckBox
    Friend WithEvents chksenddatebranch As CheckBox
    Friend WithEvents lblinterevalsend As Label
    Friend WithEvents txtinterevalsend As TextBox
    Friend WithEvents idbranch As Label
    Friend WithEvents btndelperson As Button
End Class
