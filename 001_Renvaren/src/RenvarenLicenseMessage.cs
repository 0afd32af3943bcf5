using System;

namespace Renvaren
{
	/// <summary>
	/// The notice that a component is an evaluation version.
	/// </summary>
	internal static class RenvarenLicenseMessage
	{
		/// <summary>
		/// Tells on standard error that the component is an evaluation version. It does not wait
		/// for anyone to dismiss it.
		/// </summary>
		/// <param name="type">The component.</param>
		/// <param name="message">More text for the notice, or an empty string.</param>
		internal static void ShowEvaluationMessage(Type type, string message)
		{
			Console.Error.WriteLine("{0} ({1}) is an evaluation version.{2}",
				type.FullName, type.Assembly.GetName().Name,
				string.IsNullOrEmpty(message) ? string.Empty : " " + message);
		}
	}
}
