' Fetches a multi-day forecast as XML from a URL built from appSettings values, turns each day
' element into a row of a string-only DataTable, and binds that table to a DataList whose
' ItemCreated handler fills the labels and day/night icons. Page_Load passes the configured city
' code and day count to ChargeCadreMeteo. ChargeCadreMeteo calls PrepareDatatables for the column
' layout, walks the XML and converts values through the temperature, weekday and month helpers
' before binding. The column names are the contract shared by the parser and
' RepeaterWeather_ItemCreated. A failure while fetching, parsing or binding inside
' ChargeCadreMeteo is caught and shown in LabelWeatherXML.
Option Explicit On 

Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Xml

Public Class WeatherControl
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Read from appSettings once per control instance and trimmed. NombreJoursMeteo stays a string
    ''' and is converted to Integer only in Page_Load.
    ''' </summary>
    Public ReadOnly CodeVilleMeteo As String = Trim(System.Configuration.ConfigurationSettings.AppSettings("CodeVilleMeteo"))
    Public ReadOnly NombreJoursMeteo As String = Trim(System.Configuration.ConfigurationSettings.AppSettings("NombreJoursMeteo"))

    ''' <summary>
    ''' PartnerID and LicenseKey go as plain query-string values into the request URL built in
    ''' ChargeCadreMeteo.
    ''' </summary>
    Public ReadOnly PartnerID As String = Trim(System.Configuration.ConfigurationSettings.AppSettings("PartnerID"))
    Public ReadOnly LicenseKey As String = Trim(System.Configuration.ConfigurationSettings.AppSettings("LicenseKey"))
    Public ReadOnly URLWeatherBase As String = Trim(System.Configuration.ConfigurationSettings.AppSettings("URLWeatherBase"))

    ''' <summary>
    ''' Despite its name this is a DataList; it receives TableTempMeteo as its data source.
    ''' </summary>
    Protected WithEvents RepeaterWeather As System.Web.UI.WebControls.DataList
    ''' <summary>
    ''' Stays hidden unless the load fails, when the Catch block makes it visible and appends the
    ''' exception message.
    ''' </summary>
    Protected WithEvents LabelWeatherXML As System.Web.UI.WebControls.Label
    Protected WithEvents LabelDate As System.Web.UI.WebControls.Label
    Protected WithEvents LabelTempMax As System.Web.UI.WebControls.Label
    Protected WithEvents LabelTempMin As System.Web.UI.WebControls.Label
    Protected WithEvents LabelHumidite As System.Web.UI.WebControls.Label
    Protected WithEvents ImageTempMeteoJour As System.Web.UI.WebControls.Image
    Protected WithEvents ImageTempMeteoNuit As System.Web.UI.WebControls.Image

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


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This conversion sits outside the Try in ChargeCadreMeteo, so an empty or non-numeric
        ' NombreJoursMeteo throws here and is not reported through LabelWeatherXML.
        ChargeCadreMeteo(CodeVilleMeteo, CType(NombreJoursMeteo, Integer))
    End Sub

    Private Sub ChargeCadreMeteo(ByVal CodeVille As String, ByVal nbjours As Integer)

        Dim rowcadremeteo As DataRow
        ' The URL is the base, then the city code, then the query: dayf carries nbjours and
        ' par/key carry the partner credentials, so URLWeatherBase must end where a city code can
        ' be appended directly.
        Dim AddrWeather As String = URLWeatherBase & CodeVille & "?cc=*&unit=s&dayf=" & nbjours & "&prod=xoap&par=" & PartnerID & "&key=" & LicenseKey

        Dim DocXmlMeteo As New XmlDocument
        Dim LaDate As DateTime
        LaDate = DateTime.Now()
        ' LibelleDate, DecalageJour and ChampsDate are declared outside the loop, so a day element
        ' missing t, d or dt reuses the previous day's value.
        Dim LibelleDate As String = String.Empty
        Dim DecalageJour As Integer = 0
        Dim ddate As DateTime
        Dim ChampsDate() As String
        Dim TableTempMeteo As DataTable
        Dim XmlReader1 As XmlTextReader

        ' Created before the Try so the Finally block can always dispose it, even when column
        ' setup or the download fails.
        TableTempMeteo = New DataTable()

        Try
            PrepareDatatables(TableTempMeteo)

            ' XmlTextReader opens the URL itself, so the HTTP request runs synchronously during
            ' page load. DtdProcessing.Ignore skips any DOCTYPE instead of processing it.
            XmlReader1 = New XmlTextReader(AddrWeather)
            XmlReader1.DtdProcessing = DtdProcessing.Ignore
            DocXmlMeteo.Load(XmlReader1)

            Dim noeudracine As XmlNode
            Dim noeudenfant As XmlNode
            noeudracine = DocXmlMeteo.DocumentElement
            'Boucle des noeuds potentiels
            For Each noeudenfant In noeudracine.ChildNodes
                ' Element names are lowercased and trimmed before comparison. Only dayf children
                ' of the root are read and other elements of the response are ignored.
                If noeudenfant.Name.ToLower.Trim = "dayf" Then

                    Dim oNoeudJourDayf As XmlNode
                    For Each oNoeudJourDayf In noeudenfant.ChildNodes
                        If oNoeudJourDayf.Name.ToLower.Trim = "day" Then

                            Dim attr As XmlAttribute
                            rowcadremeteo = TableTempMeteo.NewRow()

                            If Not oNoeudJourDayf.Attributes Is Nothing Then

                                'on boucle sur les attributs du noeud en cours
                                If oNoeudJourDayf.Attributes.Count > 0 Then
                                    For Each attr In oNoeudJourDayf.Attributes
                                        If attr.Name = "dt" Then
                                            ' Splits on a single space: element 0 goes to the
                                            ' month translator and element 1 is used as the day
                                            ' number.
                                            ChampsDate = attr.Value.Split(CChar(" "))
                                        ElseIf attr.Name = "t" Then
                                            LibelleDate = attr.Value
                                        ElseIf attr.Name = "d" Then
                                            ' A non-integer d value throws here, which aborts the
                                            ' whole load and binds no rows.
                                            DecalageJour = CType(attr.Value, Integer)
                                        End If
                                    Next
                                    ' The year comes from today plus the offset, so with today on
                                    ' 30 December and d=3 the label carries the following year.
                                    ddate = LaDate.AddDays(DecalageJour)
                                    ' For example t="Monday", dt="Oct 12", d=0 gives "Lundi 12
                                    ' Octobre" followed by the current year. An unmatched weekday
                                    ' or month yields Nothing from the helper, which concatenates
                                    ' as an empty string.
                                    LibelleDate = Me.TransformeMotJourUS_FR(LibelleDate) & " " & ChampsDate(1) & " " & Me.TransformeMotMoisUS_FR(ChampsDate(0)) & " " & ddate.Year
                                End If
                            End If
                            ' When the day has no attributes, LibelleDate is not rebuilt and the
                            ' previous row's label, or an empty string on the first row, is stored.
                            rowcadremeteo.Item("DATEJOUR") = LibelleDate
                            Dim nom_noeud_actif As String  'variable pour réduire le nombre de BOUCLE souvent longue
                            Dim noeudfilsact As XmlNode
                            Dim noeudpetitfils As XmlNode
                            For Each noeudfilsact In oNoeudJourDayf.ChildNodes 'on se déplace d'un niveau inférieur pour "pousser" le flux et obtenir les infos attendus
                                nom_noeud_actif = noeudfilsact.Name.ToLower.Trim
                                ' hi and low go through ConversionTemperature, so the row stores
                                ' either a Celsius string or the raw text when it is not numeric.
                                If nom_noeud_actif = "hi" Then
                                    rowcadremeteo.Item("TEMP_MAX") = Me.ConversionTemperature(noeudfilsact.InnerText)
                                ElseIf nom_noeud_actif = "low" Then
                                    rowcadremeteo.Item("TEMP_MIN") = Me.ConversionTemperature(noeudfilsact.InnerText)
                                ElseIf nom_noeud_actif = "part" Then
                                    ' Only the first attribute of a part element is checked,
                                    ' whatever its name. A value of d fills the day columns, n
                                    ' fills the night columns, and any other value is skipped.
                                    attr = CType(noeudfilsact.Attributes.Item(0), XmlAttribute)
                                    If attr.Value = "d" Then
                                        For Each noeudpetitfils In noeudfilsact.ChildNodes
                                            nom_noeud_actif = noeudpetitfils.Name.ToLower.Trim
                                            If nom_noeud_actif = "icon" Then
                                                rowcadremeteo.Item("CODE_IMAGE_JOUR") = noeudpetitfils.InnerText
                                            ElseIf nom_noeud_actif = "t" Then
                                                rowcadremeteo.Item("LIBELLEJOUR") = noeudpetitfils.InnerText

                                            ElseIf nom_noeud_actif = "hmid" Then
                                                ' Humidity and precipitation are taken only from the
                                                ' day part. The night part contributes just its icon
                                                ' and text.
                                                rowcadremeteo.Item("HUMIDITE") = noeudpetitfils.InnerText
                                            ElseIf nom_noeud_actif = "ppcp" Then
                                                rowcadremeteo.Item("PRECIPITATION") = noeudpetitfils.InnerText

                                            End If
                                        Next
                                    ElseIf attr.Value = "n" Then
                                        For Each noeudpetitfils In noeudfilsact.ChildNodes
                                            nom_noeud_actif = noeudpetitfils.Name.ToLower.Trim
                                            If nom_noeud_actif = "icon" Then
                                                rowcadremeteo.Item("CODE_IMAGE_NUIT") = noeudpetitfils.InnerText
                                            ElseIf nom_noeud_actif = "t" Then
                                                rowcadremeteo.Item("LIBELLENUIT") = noeudpetitfils.InnerText
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                            ' A row is added for every day element, even one with no hi, low or
                            ' part children, leaving those columns DBNull.
                            TableTempMeteo.Rows.Add(rowcadremeteo)
                        End If
                    Next
                End If
            Next

            ' Binding happens only after the whole document has been parsed, so any exception
            ' earlier in the Try means no rows are shown at all.
            RepeaterWeather.DataSource = TableTempMeteo
            RepeaterWeather.DataBind()

        Catch LaException As Exception
            Me.LabelWeatherXML.Visible = True

            ' Uses &= so any text the label already holds stays in front of the message.
            Me.LabelWeatherXML.Text &= "Chargement du document XML impossible.<br>Exception : " & LaException.Message

        Finally
            ' Runs on success and on failure. XmlReader1 is closed only if the reader was actually
            ' created before an exception.
            TableTempMeteo.Dispose()
            If Not XmlReader1 Is Nothing Then XmlReader1.Close()
            XmlReader1 = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' DataItem is only available while DataBind runs, so the items that a postback rebuilds from
    ''' view state are skipped; header, footer, separator, selected and edit items are skipped by the
    ''' type check.
    ''' </summary>
    Private Sub RepeaterWeather_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs) Handles RepeaterWeather.ItemCreated

        ' Each DataItem is a DataRowView of TableTempMeteo, and indexing it by column name reads
        ' the row through late binding. And evaluates both sides, which is harmless here because
        ' the ItemType test cannot throw.
        If Not e.Item.DataItem Is Nothing And (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem) Then
            With CType(e.Item.FindControl("LabelDate"), Label)
                .Text = CStr(e.Item.DataItem("DATEJOUR"))
            End With

            With CType(e.Item.FindControl("LabelTempMax"), Label)
                .Text = CStr(e.Item.DataItem("TEMP_MAX"))
            End With

            With CType(e.Item.FindControl("LabelTempMin"), Label)
                .Text = CStr(e.Item.DataItem("TEMP_MIN"))
            End With

            With CType(e.Item.FindControl("LabelHumidite"), Label)
                .Text = CStr(e.Item.DataItem("HUMIDITE"))
            End With

            With CType(e.Item.FindControl("ImageTempMeteoJour"), Image)
                ' The icon code from the feed becomes the file name, so icon "28" gives
                ' ./WeatherIncons/28.png.
                .ImageUrl = "./WeatherIncons/" & e.Item.DataItem("CODE_IMAGE_JOUR") & ".png"
                .AlternateText = CStr(e.Item.DataItem("LIBELLEJOUR"))
            End With

            With CType(e.Item.FindControl("ImageTempMeteoNuit"), Image)
                .ImageUrl = "./WeatherIncons/" & e.Item.DataItem("CODE_IMAGE_NUIT") & ".png"
                .AlternateText = CStr(e.Item.DataItem("LIBELLENUIT"))
            End With

        End If
    End Sub

    ''' <summary>
    ''' Defines nine String columns. Every name used by ChargeCadreMeteo and
    ''' RepeaterWeather_ItemCreated must match one of them exactly, or those calls fail at run time.
    ''' </summary>
    Private Sub PrepareDatatables(ByRef LaTablePrepare As DataTable)

        Dim NouvelleColonne As DataColumn

        NouvelleColonne = New DataColumn() With {.DataType = System.Type.GetType("System.String"), .Caption = "CODE_IMAGE_JOUR", .ColumnName = "CODE_IMAGE_JOUR"}
        LaTablePrepare.Columns.Add(NouvelleColonne)

        NouvelleColonne = New DataColumn() With {.DataType = System.Type.GetType("System.String"), .Caption = "CODE_IMAGE_NUIT", .ColumnName = "CODE_IMAGE_NUIT"}
        LaTablePrepare.Columns.Add(NouvelleColonne)

        NouvelleColonne = New DataColumn() With {.DataType = System.Type.GetType("System.String"), .Caption = "TEMP_MAX", .ColumnName = "TEMP_MAX"}
        LaTablePrepare.Columns.Add(NouvelleColonne)

        NouvelleColonne = New DataColumn() With {.DataType = System.Type.GetType("System.String"), .Caption = "TEMP_MIN", .ColumnName = "TEMP_MIN"}
        LaTablePrepare.Columns.Add(NouvelleColonne)

        NouvelleColonne = New DataColumn() With {.DataType = System.Type.GetType("System.String"), .Caption = "HUMIDITE", .ColumnName = "HUMIDITE"}
        LaTablePrepare.Columns.Add(NouvelleColonne)

        NouvelleColonne = New DataColumn() With {.DataType = System.Type.GetType("System.String"), .Caption = "PRECIPITATION", .ColumnName = "PRECIPITATION"}
        LaTablePrepare.Columns.Add(NouvelleColonne)

        NouvelleColonne = New DataColumn() With {.DataType = System.Type.GetType("System.String"), .Caption = "DATEJOUR", .ColumnName = "DATEJOUR"}
        LaTablePrepare.Columns.Add(NouvelleColonne)

        NouvelleColonne = New DataColumn() With {.DataType = System.Type.GetType("System.String"), .Caption = "LIBELLEJOUR", .ColumnName = "LIBELLEJOUR"}
        LaTablePrepare.Columns.Add(NouvelleColonne)

        NouvelleColonne = New DataColumn() With {.DataType = System.Type.GetType("System.String"), .Caption = "LIBELLENUIT", .ColumnName = "LIBELLENUIT"}
        LaTablePrepare.Columns.Add(NouvelleColonne)

        NouvelleColonne.Dispose()

    End Sub

    Public Function TransformeMotMoisUS_FR(ByVal Chaine As String) As String
        ' Matches three-letter English abbreviations in any case. Any other input falls out of the
        ' Select and returns Nothing.
        Select Case Chaine.ToLower
            Case "jan" : Return "Janvier"
            Case "feb" : Return "Février"
            Case "mar" : Return "Mars"
            Case "apr" : Return "Avril"
            Case "may" : Return "Mai"
            Case "jun" : Return "Juin"
            Case "jul" : Return "Juillet"
            Case "aug" : Return "Aout"
            Case "sep" : Return "Septembre"
            Case "oct" : Return "Octobre"
            Case "nov" : Return "Novembre"
            Case "dec" : Return "Décembre"
        End Select
    End Function

    Public Function ConversionTemperature(ByVal Farenheit As String) As String

        Try
            Dim TemperatureLocal As Double

            ' The division is floating point, so "77" gives (45/9)*5 = 25 and "0" gives -17.78,
            ' rounded to -18.
            TemperatureLocal = (((CType(Farenheit, Integer) - 32) / 9) * 5)
            ' Math.Round with 0 digits uses banker's rounding, so an exact .5 goes to the even
            ' neighbour before "°C" is appended.
            ConversionTemperature = System.Math.Round(TemperatureLocal, 0) & "°C"
        Catch LaException As Exception
            ' A value that cannot be converted to Integer, such as "N/A", is returned unchanged
            ' without a unit.
            ConversionTemperature = Farenheit
        End Try
    End Function

    Public Function TransformeMotJourUS_FR(ByVal Chaine As String) As String
        ' Matches full English weekday names in any case. Unmatched input returns Nothing, which
        ' leaves only the day and month in the date label.
        Select Case Chaine.ToLower
            Case "monday" : Return "Lundi"
            Case "tuesday" : Return "Mardi"
            Case "wednesday" : Return "Mercredi"
            Case "thursday" : Return "Jeudi"
            Case "friday" : Return "Vendredi"
            Case "saturday" : Return "Samedi"
            Case "sunday" : Return "Dimanche"
        End Select
    End Function
End Class
