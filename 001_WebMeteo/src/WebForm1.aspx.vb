''' <summary>
''' Page hosting the weather panel; it has no logic of its own.
''' </summary>
Public Class WebForm1
    Inherits System.Web.UI.Page

#Region " Code généré par le Concepteur Web Form "

    '''<summary>
    '''Méthode requise pour la prise en charge du concepteur - ne modifiez pas
    '''le contenu de cette méthode avec l'éditeur de code.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'REMARQUE : la déclaration d'espace réservé suivante est requise par le Concepteur Web Form.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN : la déclaration requise par le Concepteur Web Form
        '          ne peut pas être modifiée avec l'éditeur de code.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Empty, so everything the page shows comes from its markup and the controls it contains.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

End Class
