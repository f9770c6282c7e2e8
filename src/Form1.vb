' Holds the form's per-instance state: a block of Boolean flags that all start False, two arrays
' with no bounds, strings for server, computer, database and folder settings that start empty, and
' Long identifiers that start at zero. The constructor only runs the designer's
' InitializeComponent, so every field keeps its declared default until other members of the
' partial class assign it.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Dim Gdatabasewithfolder As String = ""
    Dim mnubanktrans As Boolean = False
    Dim mnucashstortrans As Boolean = False
    Dim mnudis_s As Boolean = False
    Dim mnudis_w As Boolean = False
    Dim mnufirstkedcashstor As Boolean = False
    Dim mnufirstkedbank As Boolean = False
    Dim mnufirstkedperson As Boolean = False
    Dim mnuinbank As Boolean = False
    Dim mnuoutbank As Boolean = False
    Dim mnutransfromcashstortrans As Boolean = False
    Dim mnutranstocashstortrans As Boolean = False
    Dim mnukedmulti As Boolean = False
    Dim mnusarf_s As Boolean = False
    Dim mnusarf_w As Boolean = False
    Dim mnusdad_sbranch As Boolean = False
    Dim mnusdad_wbranch As Boolean = False
    Dim mnutransfrombranch As Boolean = False
    Dim mnutranstobranch As Boolean = False
    Dim mnutransstor As Boolean = False
    Dim mnudefbank As Boolean = False
    Dim mnudefstor As Boolean = False
    Dim mnudefcashstor As Boolean = False
    Dim mnudefgroupperson As Boolean = False
    Dim mnukindperson As Boolean = False
    Dim mnucost As Boolean = False
    Dim mnuearn As Boolean = False
    Dim mnucostbranch As Boolean = False
    Dim mnuearnbranch As Boolean = False
    Dim mnusdad_s As Boolean = False
    Dim mnusdad_w As Boolean = False
    Dim mnureturn_s As Boolean = False
    Dim mnusadr As Boolean = False
    Dim mnuinputgard As Boolean = False
    Dim mnuward As Boolean = False
    Dim mnureturn_w As Boolean = False
    Dim mnutransstorbranch As Boolean = False
    Dim mnuresturant As Boolean = False

    ''' <summary>
    ''' These arrays are declared without bounds, so both are Nothing until a ReDim or an
    ''' assignment; indexing them before that throws a NullReferenceException.
    ''' </summary>
    Dim Gsecbit() As String
    Dim Gsecbitv() As Boolean
    Dim Grunweb As Boolean = False
    Dim Gserverinstantpass As String = ""
    Dim remotecomp As String = ""
    Dim Gserverinstantdatabase As String = ""
    Dim Gserverinstant As String = ""
    Dim Gserverinstantiduser As String = ""
    Dim localcomp As String = ""
    Dim localserver As String = ""
    Dim Gcurdir As String = ""
    ''' <summary>
    ''' This is the only Boolean field in the class that starts True.
    ''' </summary>
    Dim GchkremoveIDENTITY_INSERT As Boolean = True
    Dim Gidbranch As Long = 0
    Dim Gidprogram As Long = 0
    Dim Gidprogramitems As Long = 0

    Dim mlastdataprogidprgramitems As String = ""
    Dim mlastdataprogidbranch As String = ""
    Dim moptlangstart As String = ""

    Dim maxid As Long = 0
    Dim minid As Long = 0
    Dim mipimportexport As String = ""
    Dim mdbimportexport As String = ""
    Dim mlinckok As Boolean = False

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' VB runs the field initializers above after the base constructor and before this body, so
    ''' every default is already in place when InitializeComponent creates the controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
