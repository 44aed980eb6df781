using System.Diagnostics.CodeAnalysis;
using System.IO;

namespace Utility.Systems
{
	/// <summary>
	/// Implementers must read fields in StreamIn in exactly the order StreamOut wrote them, or the
	/// stream becomes misaligned.
	/// </summary>
	[SuppressMessage("StyleCop.CSharp.ReadabilityRules",
	                 "SA1649:File name must match first type name",
	                 Justification = "Reviewed.")]
	public interface IStreamableObject
	{
		/// <summary>
		/// Does the work of streaming in an object from a BinaryReader object.
		/// </summary>
		/// <param name="br">
		/// The br.
		/// </param>
		void StreamIn(BinaryReader br);

		/// <summary>
		/// Does the work of streaming out an object using a BinaryWriter object.
		/// </summary>
		/// <param name="bw">
		/// The bw.
		/// </param>
		void StreamOut(BinaryWriter bw);
	}
}
