' Holds the private state of a Windows Forms window: Boolean flags that start False, string
' settings that start empty, Long values that start at zero, and two arrays left unallocated. The
' only behaviour shown is the constructor, which builds the designer-made controls; every field
' initializer runs before that call.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    Private Gdatabasewithfolder As String = ""

    ''' <summary>
    ''' All the flags from here through mnuresturant start False, so each one reads as off until
    ''' code sets it.
    ''' </summary>
    Private mnubanktrans As Boolean = False
    Private mnucashstortrans As Boolean = False
    Private mnudis_s As Boolean = False
    Private mnudis_w As Boolean = False
    Private mnufirstkedcashstor As Boolean = False
    Private mnufirstkedbank As Boolean = False
    Private mnufirstkedperson As Boolean = False
    Private mnuinbank As Boolean = False
    Private mnuoutbank As Boolean = False
    Private mnutransfromcashstortrans As Boolean = False
    Private mnutranstocashstortrans As Boolean = False
    Private mnukedmulti As Boolean = False
    Private mnusarf_s As Boolean = False
    Private mnusarf_w As Boolean = False
    Private mnusdad_sbranch As Boolean = False
    Private mnusdad_wbranch As Boolean = False
    Private mnutransfrombranch As Boolean = False
    Private mnutranstobranch As Boolean = False
    Private mnutransstor As Boolean = False
    Private mnudefbank As Boolean = False
    Private mnudefstor As Boolean = False
    Private mnudefcashstor As Boolean = False
    Private mnudefgroupperson As Boolean = False
    Private mnukindperson As Boolean = False
    Private mnucost As Boolean = False
    Private mnuearn As Boolean = False
    Private mnucostbranch As Boolean = False
    Private mnuearnbranch As Boolean = False
    Private mnusdad_s As Boolean = False
    Private mnusdad_w As Boolean = False
    Private mnureturn_s As Boolean = False
    Private mnusadr As Boolean = False
    Private mnuinputgard As Boolean = False
    Private mnuward As Boolean = False
    Private mnureturn_w As Boolean = False
    Private mnutransstorbranch As Boolean = False
    Private mnuresturant As Boolean = False
    ''' <summary>
    ''' Both arrays are declared without bounds, so they stay Nothing until they are assigned or
    ''' ReDim'd, and indexing them earlier throws a NullReferenceException.
    ''' </summary>
    Private Gsecbit() As String
    Private Gsecbitv() As Boolean

    Private Grunweb As Boolean = False
    Private Gserverinstantpass As String = ""
    Private remotecomp As String = ""

    Private Gserverinstantdatabase As String = ""
    Private Gserverinstant As String = ""
    Private Gserverinstantiduser As String = ""

    Private localcomp As String = ""
    Private localserver As String = ""
    Private Gcurdir As String = ""
    ''' <summary>
    ''' This is the only Boolean field here that starts True.
    ''' </summary>
    Private GchkremoveIDENTITY_INSERT As Boolean = True
    Private Gidbranch As Long = 0
    Private Gidprogram As Long = 0
    Private Gidprogramitems As Long = 0
    Private mlastdataprogidprgramitems As String = ""
    Private mlastdataprogidbranch As String = ""
    Private moptlangstart As String = ""
    Private mlastdataprogiduser As String = ""
    ''' <summary>
    ''' Both start at 0, so they give the same value until one is assigned.
    ''' </summary>
    Private maxid As Long = 0
    Private minid As Long = 0
    Private mipimportexport As String = ""
    Private mdbimportexport As String = ""
    Private mlinckok As Boolean = False

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' InitializeComponent creates the form's controls, so any code added to this constructor that
    ''' uses them must come after this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
