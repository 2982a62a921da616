using System.ComponentModel;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Common view of the panel and its components for the collection editors and the
	/// component collection: each holds child components shown by a list of elements.
	/// </summary>
	internal interface IInputComponent
	{
		/// <summary>True while the owner is being initialized (ISupportInitialize, XML load).</summary>
		bool Initializing { get; }

		/// <summary>The container the owner is sited in, used to name new components.</summary>
		IContainer Container { get; }

		/// <summary>The child components, or null when the owner has none.</summary>
		InputComponentCollection GetComponents();

		/// <summary>The element list that shows the child components, in the same order.</summary>
		ElementList GetElements();

		/// <summary>The kinds of item the collection editor offers to add.</summary>
		NewItemType[] GetEditorNewItemTypes();

		/// <summary>Index into GetEditorNewItemTypes of the kind added by default.</summary>
		int GetDefaultNewTypeIndex();

		/// <summary>Caption of the collection editor.</summary>
		string GetEditorCaption();
	}

	/// <summary>
	/// Marks the components whose text carries a keyboard accelerator ('&amp;' before a letter).
	/// </summary>
	internal interface ISupportAccelerator
	{
	}
}
