namespace Solrivex.Common
{
	/// <summary>
	/// Represents the method that will handle all progress events
	/// </summary>
	public delegate void ProgressDelegate(object sender, ProgressEventArgs e);
}
