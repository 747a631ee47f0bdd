// Stand-in for SharePoint's web part API, which is a host program that can't be had here.
// It holds only what the web part wpMeteo uses, so that the web part builds and runs on plain ASP.NET.
using System;
using System.Web;
using System.Web.UI;

namespace Microsoft.SharePoint.WebPartPages
{
	public abstract class WebPart : System.Web.UI.WebControls.WebParts.WebPart
	{
		/// <summary>
		/// Site path where the host serves the web part's images: /_wpresources/ and the assembly name.
		/// </summary>
		public string ClassResourcePath
		{
			get { return "/_wpresources/" + GetType().Assembly.GetName().Name; }
		}

		protected override void Render(HtmlTextWriter writer)
		{
			RenderWebPart(writer);
		}

		protected virtual void RenderWebPart(HtmlTextWriter output)
		{
			RenderChildren(output);
		}
	}

	public enum Storage { Shared }

	[AttributeUsage(AttributeTargets.Property)]
	public sealed class WebPartStorageAttribute : Attribute
	{
		public WebPartStorageAttribute(Storage storage) { }
	}

	[AttributeUsage(AttributeTargets.Property)]
	public sealed class FriendlyNameAttribute : Attribute
	{
		public FriendlyNameAttribute(string name) { }
	}
}

namespace Microsoft.SharePoint.Utilities
{
	public static class SPEncode
	{
		public static string HtmlEncode(string text)
		{
			return HttpUtility.HtmlEncode(text);
		}
	}
}

// Namespaces that wpMeteo.cs imports without using anything from them.
namespace Microsoft.SharePoint { internal class Namespace { } }
namespace Microsoft.SharePoint.Administration { internal class Namespace { } }
namespace Microsoft.SharePoint.WebControls { internal class Namespace { } }
namespace Microsoft.SharePoint.Workflow { internal class Namespace { } }
