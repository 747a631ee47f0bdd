using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml;
using System.Xml.Serialization;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.Workflow;

namespace Meteo
{
	/// <summary>
	/// Web Part qui affiche la météo du jour à partir du service Météo distribué
	/// par WEATHER.COM
	/// Il faut créer un compte chez ce fournisseur de service afin de s'identifier
	/// et récupérer la météo auprès de ce service
	/// Il est possible de récupérer la météo de plusieurs villes et ce en mettant
	/// les paramètres nécessaires dans la Web Part
	/// </summary>
	[ToolboxData("<{0}:wpMeteo runat=server></{0}:wpMeteo>"), XmlRoot(Namespace="Meteo")]
	[DefaultProperty("Text")]
	
	public class wpMeteo : Microsoft.SharePoint.WebPartPages.WebPart
	{
		/// <summary>
		/// définition des variables des propriétés de la Web Part
		/// </summary>
		private const string defaultCodeVilleMeteo = "SZXX0017";
		private const string defaultPartnerID = "XXXXXXXXXXXXXX";
		private const string defaultLicenseKey = "XXXXXXXXXXXXXXXXXX";
		private const int defaultNombreJoursMeteo = 2;
		private const string defaultSiteMeteo = "http://www.weather.com";
		private const string defaultURL = "http://xoap.weather.com/weather/local/";
		private const bool defaultAffH = false;
		private string CodeVilleMeteo = defaultCodeVilleMeteo;
		private string PartnerID = defaultPartnerID;
		private string LicenseKey = defaultLicenseKey;
		private int NombreJoursMeteo = defaultNombreJoursMeteo;
		private string sSiteMeteo = defaultSiteMeteo;
		private string sURL = defaultURL;
		private bool bAffH = defaultAffH;
		private Table tblMeteo = null;
		/// <summary>
		/// définition des tableaux contenant les retours 
		/// </summary>
		private string[] sTempMax = new string[5];
		private string[] sTempMin = new string[5];
		private string[] sDessinActuel = new string[5];
		private string[] sVent = new string[5];
		private string[] sHum = new string[5];
		/// <summary>
		/// Code de la ville souhaitée,
		/// paramètre envoyé à WEATHER.COM
		/// il s'agit d'une valeur fournie dans le tableau listant les villes
		/// disponibles dans l'environnement de WEATHER.COM permettant l'accès
		/// à tous les détails de la météo
		/// </summary>
		[FriendlyNameAttribute("Code de la ville souhaitée"),
		Category("Configuration"),
		Browsable(true),
		DefaultValueAttribute(defaultCodeVilleMeteo),
		Description("Code de la ville souhaitée"),
		WebPartStorage(Storage.Shared)]
		public string codeVilleMeteo{
			get
			{
				return CodeVilleMeteo;
			}
			set
			{
				CodeVilleMeteo = value;
			}
		}
		/// <summary>
		/// ID de partenariat : 
		/// fourni par WEATHER.COM à la personne s'étant enregistrée au préalable
		/// il s'agit de l'ID du propriétaire de la Web Part
		/// </summary>
		[FriendlyNameAttribute("ID Weather.Com"),
		Category("Configuration"),
		Browsable(true),
		DefaultValueAttribute(defaultPartnerID),
		Description("ID de partenariat avec Weather.Com"),
		WebPartStorage(Storage.Shared)]
		public string partnerID{
			get
			{
				return PartnerID;
			}
			set
			{
				PartnerID = value;
			}
		}
		/// <summary>
		/// Clé de license : 
		/// fourni par WEATHER.COM à la personne s'étant enregistrée au préalable
		/// associé à l'ID partner
		/// </summary>
		[FriendlyNameAttribute("Clé de license"),
		Category("Configuration"),
		Browsable(true),
		DefaultValueAttribute(defaultLicenseKey),
		Description("Clé de license associée à l'ID partner"),
		WebPartStorage(Storage.Shared)]
		public string licenseKey{
			get
			{
				return LicenseKey;
			}
			set
			{
				LicenseKey = value;
			}
		}
		/// <summary>
		/// Nombre de jours sur lesquels la météo est demandée
		/// </summary>
		[FriendlyNameAttribute("nombre de jours"),
		Category("Configuration"),
		Browsable(true),
		DefaultValueAttribute(defaultNombreJoursMeteo),
		Description("nombre de jours entre 1 et 5"),
		WebPartStorage(Storage.Shared)]
		public int nombreJoursMeteo{
			get
			{
				return NombreJoursMeteo;
			}
			set
			{
				if((value>5)||(value<=0)){
					NombreJoursMeteo = defaultNombreJoursMeteo;
				}else
				{
					NombreJoursMeteo = value;
				}
			}
		}
		/// <summary>
		/// URL du site météo : site maître WEATHER.COM
		/// </summary>
		[FriendlyNameAttribute("Lien site météo"),
		Category("Configuration"),
		Browsable(true),
		DefaultValueAttribute(defaultSiteMeteo),
		Description("URL du site météo pour les détails"),
		WebPartStorage(Storage.Shared)]
		public string siteMeteo{
			get
			{
				return sSiteMeteo;
			}
			set
			{
				sSiteMeteo = value;
			}
		}
		/// <summary>
		/// URL de consultation de la météo - accès à WEATHER.COM
		/// </summary>
		[FriendlyNameAttribute("URL du site Météo"),
		Category("Configuration"),
		Browsable(true),
		DefaultValueAttribute(defaultURL),
		Description("URL du site de retour des info météo de la web part"),
		WebPartStorage(Storage.Shared)]
		public string surl{
			get
			{
				return sURL;
			}
			set
			{
				sURL = value;
			}
		}
		/// <summary>
		/// Affichage de la météo horizontale ou non
		/// </summary>
		[FriendlyNameAttribute("affichage horizontal"),
		Category("Configuration"),
		Browsable(true),
		DefaultValueAttribute(defaultAffH),
		Description("Affichage horizontal vrai ou faux"),
		WebPartStorage(Storage.Shared)]
		public bool affichageHor{
			get
			{
				return bAffH;
			}
			set
			{
				bAffH = value;
			}
		}
		
		/// <summary>
		/// lire le retour XML de WEATHER.COM 
		/// </summary>
		protected void ReadXmlMeteo(){
			System.Xml.XmlDocument Xdoc = new System.Xml.XmlDocument();
			/// pour atteindre le service de WEATHER.COM
			/// définition d'un retour XML
			string sInputUrl=sURL + CodeVilleMeteo + "?cc=*&unit=s&dayf=" + NombreJoursMeteo + "&prod=xoap&par=" + PartnerID + "&key=" + LicenseKey;
			/// appel du service météo
			System.Xml.XmlTextReader objReader = new System.Xml.XmlTextReader(sInputUrl);
			objReader.XmlResolver = null;
			int qtyDays = 0;
			bool bstore = false;
			try
			{
				Xdoc.Load (objReader);
				XmlNode xmlRoot = Xdoc.DocumentElement;
				for (XmlNode mainNode = xmlRoot.FirstChild;
				     mainNode != null;
				     mainNode = mainNode.NextSibling){
					if(mainNode.Name.ToLower()=="cc"){  // partie météo actuelle
						for (XmlNode myNode = mainNode.FirstChild;
						     myNode != null && qtyDays < sDessinActuel.Length;
						     myNode = myNode.NextSibling){
							if(myNode.Name.ToLower().Trim()=="icon"){  // image de la météo actuelle
								sDessinActuel[qtyDays]=myNode.InnerText;
								break;
							}
						}
					}
					if(mainNode.Name.ToLower().Trim()=="dayf"){ // partie prévisions
						for (XmlNode myNode = mainNode.FirstChild;
						     myNode != null && qtyDays < sTempMax.Length;
						     myNode = myNode.NextSibling){
							for (XmlNode iNode = myNode.FirstChild;
							     iNode != null;
							     iNode = iNode.NextSibling){
								switch (iNode.Name.ToLower().Trim()){
								case "hi":		// température max
									sTempMax[qtyDays]=ConvertFarenheitToCelsius(iNode.InnerText);
									break;
								case "low":		// température min
									sTempMin[qtyDays]=ConvertFarenheitToCelsius(iNode.InnerText);
									break;
								case "part":	// reste des infos
									if(iNode.Attributes.Item(0).Value=="d"){ // jour ou nuit
										for (XmlNode jNode = iNode.FirstChild;
										     jNode != null;
										     jNode = jNode.NextSibling){
											if(jNode.Name.ToLower().Trim()=="icon"&&qtyDays>0){ // dessin créé par le fournisseur
												/// icon d'aujourd'hui = déjà récupérée au dessus
												sDessinActuel[qtyDays]=jNode.InnerText;
											}
											if(jNode.Name.ToLower().Trim()=="hmid"){ // humidité 
												if(jNode.InnerText!=""){
													sHum[qtyDays]=jNode.InnerText + "%";
												}else
												{
													sHum[qtyDays]="";
												}
												bstore = true;
												break;
											}
											if(jNode.Name.ToLower().Trim()=="wind"){
												for (XmlNode kNode = jNode.FirstChild;
												     kNode != null;
												     kNode = kNode.NextSibling){
													/// vitesse du vent
													if(kNode.Name.ToLower().Trim()=="s"){
														sVent[qtyDays]=ConvertMphToKmh(kNode.InnerText);
														break;}
												} 
											}
										}
									}
									break;
								}
							}
							if (bstore){
								qtyDays++;
								bstore = false;
							}
						} 
					} 
				}
			}
			finally{// RAZ des objets
				Xdoc = null;
				objReader.Close();
				objReader = null;
			}
		}
		/// <summary>
		/// convertir Fahrenheit en Celsius
		/// </summary>
		/// <param name="Farenheit"></param>
		/// <returns></returns>
		private string ConvertFarenheitToCelsius(string Farenheit){
			try{
				decimal decFar = decimal.Parse(Farenheit);
				decFar = (decFar-32)/9*5;
				decFar = Math.Round(decFar,0);
				return decFar.ToString() + "°C";
			}catch{
				return Farenheit;
			}
		}
		/// <summary>
		/// convertir mph vers km/h
		/// </summary>
		/// <param name="sMph"></param>
		/// <returns></returns>
		private string ConvertMphToKmh(string sMph){
			try{
				decimal decMph = decimal.Parse(sMph);
				decMph = decMph * 16093/10000;
				decMph = Math.Round(decMph,0);
				return decMph.ToString() + " Km/h";
			}catch{
				return sMph;
			}
		}
		/// <summary>
		/// PreRender attaché à la Web Part 
		/// en charge de la construction de la météo à afficher
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void rwMeteo_PreRender(object sender, EventArgs e) { 
			Table tableMeteo = (Table)sender;
				/// première ligne
				TableRow newRow = new TableRow();
				TableCell firstCell = new TableCell();
				Literal firstliteral = new Literal();
				Image firstImage = new Image();
				try{
					/// ligne d'affichage pour la variante de la météo 
					/// horizontale ou verticale
					if(!bAffH){
					firstCell.VerticalAlign = VerticalAlign.Top;
					firstCell.ColumnSpan = 2;
					firstliteral.Text = "Aujourd'hui<br>";
					firstCell.Controls.Add(firstliteral);
					newRow.Controls.Add(firstCell);
					tableMeteo.Controls.Add(newRow);
					
					/// pour l'affichage vertical colonne : actuel
					newRow = new TableRow();
					firstCell = new TableCell();
					firstCell.VerticalAlign = VerticalAlign.Top;
					firstImage.ImageUrl = this.ClassResourcePath + "/" + sDessinActuel[0] + ".png";
					firstImage.Height = new Unit("40px");
					firstImage.Width = new Unit("40px");
					firstCell.Controls.Add(firstImage);
					newRow.Controls.Add(firstCell);

					/// colonne : Min | Max
					firstCell = new TableCell();
					firstliteral = new Literal();
					firstCell.VerticalAlign = VerticalAlign.Top;
					firstCell.HorizontalAlign = HorizontalAlign.Left;
					firstliteral.Text = "Min: " + HttpUtility.HtmlEncode(sTempMin[0]) + "<br>Max: " + HttpUtility.HtmlEncode(sTempMax[0]);
					firstCell.Controls.Add(firstliteral);
					newRow.Controls.Add(firstCell);

					/// colonne : humidité | vent
					firstCell = new TableCell();
					firstliteral = new Literal();
					firstCell.VerticalAlign = VerticalAlign.Top;
					firstCell.HorizontalAlign = HorizontalAlign.Left;
					firstliteral.Text = "Humidité: " + HttpUtility.HtmlEncode(sHum[0]) + "<br>Vent: " + HttpUtility.HtmlEncode(sVent[0]);
					firstCell.Controls.Add(firstliteral);
					newRow.Controls.Add(firstCell);
					tableMeteo.Controls.Add(newRow);
					
					if(NombreJoursMeteo>1){
						/// ligne titre des prévisions indivuelles
						newRow = new TableRow();
						firstCell = new TableCell();
						firstliteral = new Literal();
						firstCell.VerticalAlign = VerticalAlign.Top;
						firstCell.ColumnSpan = 2;
						firstliteral.Text = "Prévisions<br>";
						firstCell.Controls.Add(firstliteral);
						newRow.Controls.Add(firstCell);
						tableMeteo.Controls.Add(newRow);
						
						/// dessin de la prévision de j+1 à j+NombreJoursMeteo
						for (int g=1; g<NombreJoursMeteo; g++){
							/// affichage vertical colonne :
							/// dessin : prévision j+ nombre de jours souhaités
							newRow = new TableRow();
							firstCell = new TableCell();
							firstCell.VerticalAlign = VerticalAlign.Top;
							firstImage = new Image();
							firstImage.ImageUrl = this.ClassResourcePath + "/" + sDessinActuel[g] + ".png";
							firstImage.Height = new Unit("40px");
							firstImage.Width = new Unit("40px");
							firstCell.Controls.Add(firstImage);
							newRow.Controls.Add(firstCell);
							
							/// colonne : Min | Max
							firstCell = new TableCell();
							firstliteral = new Literal();
							firstCell.VerticalAlign = VerticalAlign.Top;
							firstCell.HorizontalAlign = HorizontalAlign.Left;
							firstliteral.Text = "Min: " + HttpUtility.HtmlEncode(sTempMin[g]) + "<br>Max: " + HttpUtility.HtmlEncode(sTempMax[g]);
							firstCell.Controls.Add(firstliteral);
							newRow.Controls.Add(firstCell);

							/// colonne : humidité | vent
							firstCell = new TableCell();
							firstliteral = new Literal();
							firstCell.VerticalAlign = VerticalAlign.Top;
							firstCell.HorizontalAlign = HorizontalAlign.Left;
							firstliteral.Text = "Humidité: " + HttpUtility.HtmlEncode(sHum[g]) + "<br>Vent: " + HttpUtility.HtmlEncode(sVent[g]);
							firstCell.Controls.Add(firstliteral);
							newRow.Controls.Add(firstCell);
							tableMeteo.Controls.Add(newRow);
						}
					}
					tableMeteo.Controls.Add(newRow);   // next records
				}else{ // mode affichage horizontal
					firstCell.VerticalAlign = VerticalAlign.Top;
					firstCell.ColumnSpan = 3;
					firstliteral.Text = "Aujourd'hui<br>";
					firstCell.Controls.Add(firstliteral);
					newRow.Controls.Add(firstCell);

					firstCell = new TableCell();
					firstliteral = new Literal();
					firstCell.VerticalAlign = VerticalAlign.Top;
					firstCell.ColumnSpan = 3;
					firstliteral.Text = "Prévision<br>";
					firstCell.Controls.Add(firstliteral);
					newRow.Controls.Add(firstCell);
					tableMeteo.Controls.Add(newRow);
					
					newRow = new TableRow();
					/// prévision à afficher à l'horizontale
					for (int g=0; g<NombreJoursMeteo; g++){
						firstCell = new TableCell();
						firstImage = new Image();
						firstCell.VerticalAlign = VerticalAlign.Top;
						firstImage.ImageUrl = this.ClassResourcePath + "/" + sDessinActuel[g] + ".png";
						firstImage.Height = new Unit("40px");
						firstImage.Width = new Unit("40px");
						firstCell.Controls.Add(firstImage);
						newRow.Controls.Add(firstCell);

						firstCell = new TableCell();
						firstliteral = new Literal();
						firstCell.VerticalAlign = VerticalAlign.Top;
						firstCell.HorizontalAlign = HorizontalAlign.Left;
						firstliteral.Text = "Min: " + HttpUtility.HtmlEncode(sTempMin[g]) + "<br>Max: " + HttpUtility.HtmlEncode(sTempMax[g]);
						firstCell.Controls.Add(firstliteral);
						newRow.Controls.Add(firstCell);
						
						firstCell = new TableCell();
						firstliteral = new Literal();
						firstCell.VerticalAlign = VerticalAlign.Top;
						firstCell.HorizontalAlign = HorizontalAlign.Left;
						firstliteral.Text = "Humidité: " + HttpUtility.HtmlEncode(sHum[g]) + "<br>Vent: " + HttpUtility.HtmlEncode(sVent[g]);
						firstCell.Controls.Add(firstliteral);
						newRow.Controls.Add(firstCell);
					}
					tableMeteo.Controls.Add(newRow);   // next records
				}
					// ajouter le lien du site
					newRow = new TableRow();
					firstCell = new TableCell();
					firstliteral = new Literal();
					firstCell.VerticalAlign = VerticalAlign.Top;
					firstCell.ColumnSpan = 3;
					firstliteral.Text = "<a href=\"" + HttpUtility.HtmlEncode(sSiteMeteo) + "\" target=\"_blank\">Prévisions détaillées</a>";
					firstCell.Controls.Add(firstliteral);
					newRow.Controls.Add(firstCell);
					tableMeteo.Controls.Add(newRow);

					/// ajouter le logo du service météo
					newRow = new TableRow();
					firstCell = new TableCell();
					firstImage = new Image();
					firstCell.ColumnSpan = 2;
					firstCell.VerticalAlign = VerticalAlign.Bottom;
					firstImage.ImageUrl = this.ClassResourcePath + "/TWClogo_32px.png";
					firstCell.Controls.Add(firstImage);
					newRow.Controls.Add(firstCell);
					tableMeteo.Controls.Add(newRow);
				}catch
				{// déconnecté du service météo pas de données importantes
					newRow = new TableRow();
					firstCell = new TableCell();
					firstliteral = new Literal();
					firstliteral.Text = "données météo indisponible";
					firstCell.Controls.Add(firstliteral);
					newRow.Controls.Add(firstCell);
					tableMeteo.Controls.Add(newRow);
				}finally{
					/// RAZ des objets
					if(newRow!=null){ newRow.Dispose();}
					if(firstCell!=null){ firstCell.Dispose();}
					if(firstliteral!=null){ firstliteral.Dispose();}
					if(firstImage!=null){ firstImage.Dispose();}
				}
				
		}
		/// <summary>
		/// définition des controles à afficher
		/// wpMeteo
		/// </summary>
		protected override void CreateChildControls() {
			tblMeteo = new Table();
			tblMeteo.Width = new Unit("100%");
			Controls.Add(tblMeteo);
			try{
				ReadXmlMeteo();
				tblMeteo.PreRender += new EventHandler(rwMeteo_PreRender);
			}catch
			{// service météo injoignable ou XML invalide
				TableCell firstCell = new TableCell();
				firstCell.Text = "données météo indisponible";
				TableRow newRow = new TableRow();
				newRow.Cells.Add(firstCell);
				tblMeteo.Rows.Add(newRow);
			}
			base.CreateChildControls();
		}
		/// <summary>
		/// affichage des controles
		/// wpMeteo 
		/// exception = message
		/// </summary>
		/// <param name="output"></param>
		protected override void RenderWebPart(HtmlTextWriter output) {
			try {
				tblMeteo.RenderControl(output);
			} catch {
				output.Write(SPEncode.HtmlEncode("données météo indisponibles"));
			}
		}        
    }
}
