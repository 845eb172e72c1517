Partial Class Form1
    Inherits System.Windows.Forms.Form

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
