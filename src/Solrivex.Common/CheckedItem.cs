using System;

namespace Solrivex.Common
{
	[Serializable()]
	public class CheckedItem
	{
		#region "Fields"

		private String _item;
		private Boolean isSelected;

		#endregion

		#region "Properties"

		/// <summary>
		/// Pairs a text item with its checked state.
		/// </summary>
		public CheckedItem(String item, Boolean isSelected)
		{
			this._item = item;
			this.isSelected = isSelected;
		}
		
		/// <summary>
		/// Gets and Sets the value of _item
		/// </summary>
		public String Item
		{
			get { return this._item; }
			set { this._item = value; }
		}
		
		/// <summary>
		/// Gets and Sets the value of isSelected
		/// </summary>
		public Boolean IsSelected
		{
			// Whether the item is checked; stored as given.
			get { return this.isSelected; }
			set { this.isSelected = value; }
		}

		#endregion

	}
}
