using System;

namespace Solrivex.Common
{
	/// <summary>
	/// Provides data for progress events
	/// </summary>
	public class ProgressEventArgs : EventArgs
	{
		#region "Fields"

		private Int32 _percentage;
		private String _description;

		#endregion

		#region "Constructor"

		/// <summary>
		/// Creates an instance of the ProgressEventArgs class
		/// </summary>
		/// <param name="percentage">The percentage of the progress (from 0-100)</param>
		/// <param name="description">A description of the progress</param>
		public ProgressEventArgs(Int32 percentage, String description)
		{
			// Stored as given; the 0-100 range is not enforced, so values outside it pass through
			// unchanged.
			this._percentage = percentage;
			this._description = description;
		}

		#endregion

		#region "Properties"

		/// <summary>
		/// Gets/sets the percentage of the progress (from 0-100)
		/// </summary>
		public Int32 Percentage
		{
			get { return this._percentage; }
			set { this._percentage = value; }
		}
		/// <summary>
		/// Gets/sets the description of the progress; may be null if the caller passed null.
		/// </summary>
		public String Description
		{
			get { return this._description; }
			set { this._description = value; }
		}

		#endregion
	}
}
