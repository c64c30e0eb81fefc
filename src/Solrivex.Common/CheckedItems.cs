/*
 * Holds a serializable, replaceable list of CheckedItem entries.
 */
using System;
using System.Collections.Generic;

namespace Solrivex.Common
{
	[Serializable()]
	public class CheckedItems
	{
		#region "Fields"

		List<CheckedItem> _list = new List<CheckedItem>();
		#endregion

		#region "Properties"

		public CheckedItems()
		{
			this._list = new List<CheckedItem>();
		}

	
		/// <summary>
		/// List
		/// </summary>
		public List<CheckedItem> List
		{
			get { return this._list; }
			// Any list, null included, replaces the current one, and the caller's reference is
			// kept.
			set { this._list = value; }
		}
		#endregion

	}
}
