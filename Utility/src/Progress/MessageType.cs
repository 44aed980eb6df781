/*
 * Kinds of messages passed through progress and message reporting, where some names are aliases of
 * others.
 */
using System.Diagnostics.CodeAnalysis;

namespace Utility.Progress
{
	[SuppressMessage("StyleCop.CSharp.DocumentationRules", "SA1602:EnumerationItemsMustBeDocumented", Justification = "Reviewed. Suppression is OK here.")]
	public enum MessageType
	{
		TaskStart,
		TaskEnd,
		TimeTaken,
		Status,
		Success,
		Warning,
		FatalError,
		ProgressUpdate,
		Debug,
		Info,
		/// <summary>
		/// Information shares Info's value, so Error continues the numbering from Info without a
		/// gap.
		/// </summary>
		Information = Info,
		Error,
		Error_ = Error,
		CriticalError,
		GeneralError,
		ConsoleLogOnly,
		Completion,
		Default,
		Detailed,
		Header,
		MetaData,
		Minor,
		PlainText,
		Progress,
		Title,
		Verbose
	}
}
