using System.Diagnostics.CodeAnalysis;

namespace Utility.Web
{
	/// <summary>
	/// Enum of possible HTTP request types
	/// </summary>
	[SuppressMessage("StyleCop.CSharp.DocumentationRules", "SA1602:EnumerationItemsMustBeDocumented", Justification = "Reviewed. Suppression is OK here.")]
	public enum RequestType
	{
		/// <summary>
		/// HTTP method names; ToString yields the uppercase verb as written.
		/// </summary>
		GET,
		POST,
		PUT,
		DELETE
	}
}
