/*
 * Adds string helpers to a combo box's component collection. The add and insert helpers wrap each
 * string in a new InputOption. Lookups compare the string with each InputOption's Text using
 * case-sensitive ordinal Equals and skip items of any other type. They return the first match or
 * -1, and null text never matches.
 */
using System;
using System.Collections;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Represents the collection of InputOption in an InputComboBox control.
	/// </summary>
	public class InputComboBoxItemCollection : InputComponentCollection
	{
		internal InputComboBoxItemCollection(InputComboBox comboBox) : base(comboBox)
		{
		}

		public int AddText(string text)
		{
			return List.Add(new InputOption(text));
		}

		/// <summary>
		/// A null array adds nothing, and each element, including a null one, is wrapped in its own
		/// InputOption.
		/// </summary>
		public void AddText(string[] textItems)
		{
			if (textItems != null)
			{
				for (int i = 0; i < textItems.Length; i++)
				{
					List.Add(new InputOption(textItems[i]));
				}
			}
		}

		public void InsertText(int index, string text)
		{
			List.Insert(index, new InputOption(text));
		}

		public void RemoveText(string text)
		{
			int index = IndexOfText(text);
			// Only the first matching option is removed, and text that is not found is ignored.
			if (index >= 0) List.RemoveAt(index);
		}

		public bool ContainsText(string text)
		{
			if (text != null)
			{
				ArrayList list = this.InnerList;
				for (int i = 0; i < list.Count; i++)
				{
					InputOption option = list[i] as InputOption;
					if (option != null)
					{
						if (text.Equals(option.Text)) return true;
					}
				}
			}
			return false;
		}

		public int IndexOfText(string text)
		{
			if (text != null) 
			{
				ArrayList list = this.InnerList;
				for (int i = 0; i < list.Count; i++)
				{
					InputOption option = list[i] as InputOption;
					if (option != null)
					{
						if (text.Equals(option.Text)) return i;
					}
				}
			}
			return -1;
		}
	}
}
