using System;
using System.ComponentModel;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Property category shown in the property grid. The one-argument form names a standard
	/// category ("Appearance", "Behavior", ...), which the base class translates; the two-argument
	/// form gives a resource key and the text shown for it.
	/// </summary>
	[AttributeUsage(AttributeTargets.All)]
	internal sealed class C1CategoryAttribute : CategoryAttribute
	{
		private readonly string _text;

		public C1CategoryAttribute(string category) : base(category)
		{
		}

		public C1CategoryAttribute(string key, string text) : base(key)
		{
			_text = text;
		}

		protected override string GetLocalizedString(string value)
		{
			return _text ?? base.GetLocalizedString(value);
		}
	}

	/// <summary>
	/// Property description shown in the property grid: a resource key and the text shown for it.
	/// </summary>
	[AttributeUsage(AttributeTargets.All)]
	internal sealed class C1DescriptionAttribute : DescriptionAttribute
	{
		public C1DescriptionAttribute(string key, string text) : base(string.IsNullOrEmpty(text) ? key : text)
		{
			Key = key;
		}

		/// <summary>
		/// The resource key of the description.
		/// </summary>
		public string Key { get; private set; }
	}
}
