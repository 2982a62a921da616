namespace C1.Win.C1InputPanel.Localization
{
	/// <summary>
	/// Texts the library shows to users and designers.
	/// </summary>
	internal static class Strings
	{
		/// <summary>
		/// Default texts, captions and messages. The messages that take arguments are format
		/// strings; the placeholders are named in each comment.
		/// </summary>
		internal static class Misc
		{
			internal static string Button { get { return "Button"; } }
			internal static string ComboBoxCollectionEditor { get { return "ComboBox Items Editor"; } }
			internal static string DefaultItem { get { return "(Default)"; } }
			internal static string Group { get { return "Group"; } }
			/// <summary>{0}: the text typed as the position.</summary>
			internal static string IncorrectPositionNumber { get { return "'{0}' is not a valid position number."; } }
			/// <summary>{0}: the name of the panel.</summary>
			internal static string LoadXFromXML { get { return "Load {0} from XML"; } }
			internal static string Menu { get { return "Menu"; } }
			internal static string MenuCollectionEditor { get { return "Menu Items Editor"; } }
			internal static string NextMonth { get { return "Next Month"; } }
			internal static string NextYear { get { return "Next Year"; } }
			internal static string NoInputPanelInXML { get { return "The XML does not contain an InputPanel node."; } }
			internal static string NotDerivedFromInputComponent { get { return "The item is not derived from InputComponent."; } }
			internal static string PanelCollectionEditor { get { return "InputPanel Items Editor"; } }
			/// <summary>{0}: the name of the panel.</summary>
			internal static string PopulateWithComponents { get { return "Populate {0} with components"; } }
			internal static string PreviousMonth { get { return "Previous Month"; } }
			internal static string PreviousYear { get { return "Previous Year"; } }
			internal static string RadioButton { get { return "RadioButton"; } }
			internal static string SettingTextNotSupported { get { return "Setting the Text property is not supported by this component."; } }
			/// <summary>{0}: today's date, formatted.</summary>
			internal static string TodayX { get { return "Today: {0}"; } }
			/// <summary>{0}: the name of the XML node.</summary>
			internal static string UnknownComponentType { get { return "Unknown component type: {0}."; } }
			internal static string UnsupportedDataSource { get { return "The data source is not supported."; } }
			/// <summary>{0}: the value, {1}: the minimum, {2}: the maximum.</summary>
			internal static string ValueOutOfBounds { get { return "The value {0} is out of range; enter a value between {1} and {2}."; } }
			/// <summary>{0}: the text typed.</summary>
			internal static string ValueOutOfScope { get { return "'{0}' is not in the list."; } }
		}
	}
}
