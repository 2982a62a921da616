using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	#region InputComponentCollection

	/// <summary>
	/// Contains all components are managed by a C1InputPanel control.
	/// </summary>
	[Editor("C1.Win.C1InputPanel.Design.InputCollectionEditor, C1.Win.C1InputPanel.4.Design, Version=4.0.20191.359", typeof(System.Drawing.Design.UITypeEditor))]
	[ListBindable(false)]
	public class InputComponentCollection : CollectionBase
	{
		private IInputComponent owner;

		internal InputComponentCollection(IInputComponent owner)
		{
			this.owner = owner;
		}

		internal virtual void SetInputPanel(C1InputPanel inputPanel)
		{
			if (inputPanel != null)
			{
				ArrayList list = this.InnerList;
				for (int i = 0; i < list.Count; i++)
				{
					((InputComponent)list[i]).InputPanel = inputPanel;
				}
			}
		}

		#region Properties

		/// <summary>
		/// Gets or sets an InputComponent in the collection at the specified index.
		/// </summary>
		/// <param name="index">The index of the item in the collection.</param>
		/// <returns></returns>
		public InputComponent this[int index]
		{
			get
			{
				return (InputComponent)this.InnerList[index];
			}
			// Goes through List rather than InnerList so that validation and the set hooks run and
			// the drawn elements follow.
			set
			{
				this.List[index] = value;
			}
		}

		/// <summary>
		/// Gets an InputComponent in the collection with the specified name.
		/// </summary>
		public InputComponent this[string name]
		{
			// Returns null instead of throwing when no item has the name, and also when the name
			// is null.
			get
			{
				int index = IndexOf(name);
				if (index >= 0) return (InputComponent)this.InnerList[index];
				return null;
			}
		}

		#endregion

		#region Methods

		/// <summary>
		/// Determines whether the specified item is in the collection.
		/// </summary>
		/// <param name="component"></param>
		/// <returns></returns>
		public bool Contains(InputComponent component)
		{
			return this.InnerList.Contains(component);
		}

		/// <summary>
		/// Determines whether the collection contains the item with the specified name.
		/// </summary>
		/// <param name="name"></param>
		/// <returns></returns>
		public bool Contains(string name)
		{
			if (name != null)
			{
				ArrayList list = this.InnerList;
				for (int i = 0; i < list.Count; i++)
				{
					// Names are compared with ordinal, case-sensitive string equality; a null name
					// never matches.
					if (name.Equals(((InputComponent)list[i]).Name)) return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Returns the zero-based index of the first occurance of the item.
		/// </summary>
		/// <param name="component"></param>
		/// <returns></returns>
		public int IndexOf(InputComponent component)
		{
			return this.InnerList.IndexOf(component);
		}

		/// <summary>
		/// Returns the zero-based index of the first occurance of the item with the specified name.
		/// </summary>
		/// <param name="name"></param>
		/// <returns></returns>
		public int IndexOf(string name)
		{
			if (name != null)
			{
				ArrayList list = this.InnerList;
				for (int i = 0; i < list.Count; i++)
				{
					if (name.Equals(((InputComponent)list[i]).Name)) return i;
				}
			}
			return -1;
		}

		/// <summary>
		/// Adds the specified item at the end of the collection.
		/// </summary>
		/// <param name="component"></param>
		/// <returns></returns>
		public int Add(InputComponent component)
		{
			return this.List.Add(component);
		}

		/// <summary>
		/// Inserts the specified InputComponent in the collection at the specified index.
		/// </summary>
		/// <param name="index">The zero-based index where the item should be inserted.</param>
		/// <param name="component">The item to insert.</param>
		public void Insert(int index, InputComponent component)
		{
			this.List.Insert(index, component);
		}

		/// <summary>
		/// Removes the first occurance of the specified item from the collection.
		/// </summary>
		/// <param name="component"></param>
		public void Remove(InputComponent component)
		{
			this.List.Remove(component);
		}

		/// <summary>
		/// Removes the item with the specified name from the collection.
		/// </summary>
		/// <param name="name"></param>
		public void Remove(string name)
		{
			// Only the first item with a matching name is removed.
			int index = IndexOf(name);
			if (index >= 0) this.RemoveAt(index);
		}

		/// <summary>
		/// Removes all items from the collection.
		/// </summary>
		/// <param name="dispose">A boolean value that indicates whether the removed items will also be disposed.</param>
		public void Clear(bool dispose)
		{
			if (dispose)
			{
				if (this.Count > 0)
				{
					// The items are copied before clearing so that every one is still disposed
					// after the collection has detached them and emptied the element list.
					ArrayList items = (ArrayList)this.InnerList.Clone();
					this.Clear();
					for (int i = 0; i < items.Count; i++)
					{
						((InputComponent)items[i]).Dispose();
					}
				}
			}
			else this.Clear();
		}

		#endregion

		#region Overrides of CollectionBase

		/// <summary>
		/// Keeps the owner's element list parallel to this collection: the element goes in at the
		/// same index as the item, so both lists must stay the same length and order.
		/// </summary>
		protected override void OnInsertComplete(int index, object value)
		{
			InputComponent component = (InputComponent)value;
			component.Owner = owner;
			ElementList elements = owner.GetElements();
			// A null element list means the owner has no drawn elements yet; the item is still
			// added and owned, only the drawn side is skipped.
			if (elements != null) elements.Insert(index, component.XInputElement);
			// Siting happens after the element is inserted, so a designer container only ever sees
			// components that are already attached to their owner.
			SiteItem(component);
			Refresh();
		}

		/// <summary>
		/// Removes the element at the same index the item had, which is only correct while both
		/// lists are still parallel.
		/// </summary>
		protected override void OnRemoveComplete(int index, object value)
		{
			((InputComponent)value).Owner = null;
			ElementList elements = owner.GetElements();
			if (elements != null) elements.RemoveAt(index);
			Refresh();
		}

		/// <summary>
		/// Replacing an item detaches the old one before attaching the new one, then swaps the
		/// drawn element in place so the index stays shared.
		/// </summary>
		protected override void OnSetComplete(int index, object oldValue, object newValue)
		{
			((InputComponent)oldValue).Owner = null;
			InputComponent component = (InputComponent)newValue;
			component.Owner = owner;
			ElementList elements = owner.GetElements();
			if (elements != null) elements[index] = component.XInputElement;
			SiteItem(component);
			Refresh();
		}

		/// <summary>
		/// Owners are cleared before CollectionBase empties the inner list, because afterwards the
		/// items can no longer be reached.
		/// </summary>
		protected override void OnClear()
		{
			ArrayList list = this.InnerList;
			for (int i = list.Count - 1; i >= 0; i--)
			{
				((InputComponent)list[i]).Owner = null;
			}
		}

		/// <summary>
		/// The element list is cleared only after the items are gone, mirroring the per-item
		/// removal done in OnRemoveComplete.
		/// </summary>
		protected override void OnClearComplete()
		{
			ElementList elements = owner.GetElements();
			if (elements != null) elements.Clear();
			Refresh();
		}

		/// <summary>
		/// Every add, insert and set passes through here, so every cast to InputComponent elsewhere
		/// in this class relies on this check.
		/// </summary>
		protected override void OnValidate(object value)
		{
			if (!(value is InputComponent))
			{
				throw new ArgumentException(Win.C1InputPanel.Localization.Strings.Misc.NotDerivedFromInputComponent, "item");
			}
		}

		/// <summary>
		/// Components get a unique name in the owner's container only once, when they have no site
		/// yet, and never while the owner is initializing.
		/// </summary>
		internal void SiteItem(InputComponent component)
		{
			if (component.Site == null && !owner.Initializing)
			{
				IContainer container = owner.Container;
				if (container != null)
				{
					container.Add(component, InputUtil.CreateUniqueName(container, component.ID));
				}
			}
		}

		/// <summary>
		/// Walks nested collections recursively, so child items of a component get the new culture
		/// as well.
		/// </summary>
		internal void UpdateCultureInfo()
        {
            ArrayList list = this.InnerList;
            for (int i = 0; i < list.Count; i++)
            {
                InputComponent inputComp = (InputComponent)list[i];
                inputComp.XInputElement.UpdateCultureInfo();
                InputComponentCollection col = inputComp.GetComponents();
                if (col != null && col.Count > 0) col.UpdateCultureInfo();
            }
        }

        internal void UpdateReadOnly()
        {
            ArrayList list = this.InnerList;
            for (int i = 0; i < list.Count; i++)
            {
                InputComponent inputComp = (InputComponent)list[i];
                inputComp.UpdateReadOnly();
                InputComponentCollection col = inputComp.GetComponents();
                if (col != null && col.Count > 0) col.UpdateReadOnly();
            }
        }

        /// <summary>
        /// A drop-down only marks its options as needing a rebuild; any other owner has the whole
        /// panel reapply its theme.
        /// </summary>
        internal void Refresh()
        {
            InputDropDown dropDown = owner as InputDropDown;
            if (dropDown != null)
            {
                dropDown.XInputElement.OptionsRefreshed = false;
            }
            else
            {
                C1InputPanel inputPanel = this.InputPanel;
                if (inputPanel != null) inputPanel.ReapplyTheme();
            }
        }
		#endregion

        #region Properties (internal)

        internal IInputComponent Owner
        {
            get
            {
                return owner;
            }
        }

		/// <summary>
		/// Resolves the panel either from the owner itself or from the owner component; it is null
		/// while the owner is not on a panel.
		/// </summary>
		internal C1InputPanel InputPanel
		{
			get
			{
				C1InputPanel panel = owner as C1InputPanel;
				if (panel == null)
				{
					InputComponent component = owner as InputComponent;
					if (component != null) panel = component.InputPanel;
				}
				return panel;
			}
		}

		#endregion
	}

	#endregion
}
