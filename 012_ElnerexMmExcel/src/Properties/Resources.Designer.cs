namespace Elnerex.MmExcel.Properties {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Resources() {
        }

        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("Elnerex.MmExcel.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        /// <summary>
        ///   Overrides the current thread's CurrentUICulture property for all
        ///   resource lookups using this strongly typed resource class.
        /// </summary>
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to AVERAGE.
        /// </summary>
        internal static string AutoCalc_Average {
            get {
                return ResourceManager.GetString("AutoCalc_Average", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to COUNT.
        /// </summary>
        internal static string AutoCalc_Count {
            get {
                return ResourceManager.GetString("AutoCalc_Count", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to MAX.
        /// </summary>
        internal static string AutoCalc_Max {
            get {
                return ResourceManager.GetString("AutoCalc_Max", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to MIN.
        /// </summary>
        internal static string AutoCalc_Min {
            get {
                return ResourceManager.GetString("AutoCalc_Min", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Off.
        /// </summary>
        internal static string AutoCalc_Off {
            get {
                return ResourceManager.GetString("AutoCalc_Off", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to SUM.
        /// </summary>
        internal static string AutoCalc_Sum {
            get {
                return ResourceManager.GetString("AutoCalc_Sum", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Boundary of {0}.
        /// </summary>
        internal static string BoundaryInfo_Format {
            get {
                return ResourceManager.GetString("BoundaryInfo_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Cancel.
        /// </summary>
        internal static string Button_Cancel {
            get {
                return ResourceManager.GetString("Button_Cancel", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to OK.
        /// </summary>
        internal static string Button_OK {
            get {
                return ResourceManager.GetString("Button_OK", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Export to CSV.
        /// </summary>
        internal static string CSVExportDisplayName {
            get {
                return ResourceManager.GetString("CSVExportDisplayName", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to CSV (comma delimited) ({0}).
        /// </summary>
        internal static string CSVFilter_Format {
            get {
                return ResourceManager.GetString("CSVFilter_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Callout: {0}.
        /// </summary>
        internal static string CalloutTopic_Format {
            get {
                return ResourceManager.GetString("CalloutTopic_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Central Topic: {0}.
        /// </summary>
        internal static string CentralTopic_Format {
            get {
                return ResourceManager.GetString("CentralTopic_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Comment Author.
        /// </summary>
        internal static string ColumnTitle_CommentAuthor {
            get {
                return ResourceManager.GetString("ColumnTitle_CommentAuthor", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Comment Author {0}.
        /// </summary>
        internal static string ColumnTitle_CommentAuthor_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_CommentAuthor_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Comment Date.
        /// </summary>
        internal static string ColumnTitle_CommentDateTime {
            get {
                return ResourceManager.GetString("ColumnTitle_CommentDateTime", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Comment Date {0}.
        /// </summary>
        internal static string ColumnTitle_CommentDateTime_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_CommentDateTime_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Comment Email.
        /// </summary>
        internal static string ColumnTitle_CommentEmail {
            get {
                return ResourceManager.GetString("ColumnTitle_CommentEmail", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Comment Email {0}.
        /// </summary>
        internal static string ColumnTitle_CommentEmail_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_CommentEmail_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Comment.
        /// </summary>
        internal static string ColumnTitle_CommentText {
            get {
                return ResourceManager.GetString("ColumnTitle_CommentText", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Comment {0}.
        /// </summary>
        internal static string ColumnTitle_CommentText_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_CommentText_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Comments.
        /// </summary>
        internal static string ColumnTitle_Comments {
            get {
                return ResourceManager.GetString("ColumnTitle_Comments", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Dependency.
        /// </summary>
        internal static string ColumnTitle_Dependency {
            get {
                return ResourceManager.GetString("ColumnTitle_Dependency", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Dependency Direction.
        /// </summary>
        internal static string ColumnTitle_DependencyDirection {
            get {
                return ResourceManager.GetString("ColumnTitle_DependencyDirection", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Dependency Direction {0}.
        /// </summary>
        internal static string ColumnTitle_DependencyDirection_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_DependencyDirection_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Dependency Type.
        /// </summary>
        internal static string ColumnTitle_DependencyType {
            get {
                return ResourceManager.GetString("ColumnTitle_DependencyType", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Dependency Type {0}.
        /// </summary>
        internal static string ColumnTitle_DependencyType_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_DependencyType_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Dependency {0}.
        /// </summary>
        internal static string ColumnTitle_Dependency_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_Dependency_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Due Date.
        /// </summary>
        internal static string ColumnTitle_DueDate {
            get {
                return ResourceManager.GetString("ColumnTitle_DueDate", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Duration ({0}).
        /// </summary>
        internal static string ColumnTitle_Duration_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_Duration_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Effort ({0}).
        /// </summary>
        internal static string ColumnTitle_Effort_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_Effort_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to General Cost.
        /// </summary>
        internal static string ColumnTitle_GeneralCost {
            get {
                return ResourceManager.GetString("ColumnTitle_GeneralCost", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Link.
        /// </summary>
        internal static string ColumnTitle_Hyperlink {
            get {
                return ResourceManager.GetString("ColumnTitle_Hyperlink", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Link {0}.
        /// </summary>
        internal static string ColumnTitle_Hyperlink_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_Hyperlink_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Icons: {0}.
        /// </summary>
        internal static string ColumnTitle_Icons_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_Icons_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Resources.
        /// </summary>
        internal static string ColumnTitle_Import_Resource {
            get {
                return ResourceManager.GetString("ColumnTitle_Import_Resource", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Level.
        /// </summary>
        internal static string ColumnTitle_Level {
            get {
                return ResourceManager.GetString("ColumnTitle_Level", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Level {0}.
        /// </summary>
        internal static string ColumnTitle_Level_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_Level_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Milestone.
        /// </summary>
        internal static string ColumnTitle_Milestone {
            get {
                return ResourceManager.GetString("ColumnTitle_Milestone", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Note.
        /// </summary>
        internal static string ColumnTitle_Note {
            get {
                return ResourceManager.GetString("ColumnTitle_Note", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Notes.
        /// </summary>
        internal static string ColumnTitle_Notes {
            get {
                return ResourceManager.GetString("ColumnTitle_Notes", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Priority.
        /// </summary>
        internal static string ColumnTitle_Priority {
            get {
                return ResourceManager.GetString("ColumnTitle_Priority", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Progress.
        /// </summary>
        internal static string ColumnTitle_Progress {
            get {
                return ResourceManager.GetString("ColumnTitle_Progress", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Property.
        /// </summary>
        internal static string ColumnTitle_Property {
            get {
                return ResourceManager.GetString("ColumnTitle_Property", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0} ({1}).
        /// </summary>
        internal static string ColumnTitle_Property_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_Property_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0} ({1}).
        /// </summary>
        internal static string ColumnTitle_Property_ShortFormat {
            get {
                return ResourceManager.GetString("ColumnTitle_Property_ShortFormat", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Relationship.
        /// </summary>
        internal static string ColumnTitle_Relationship {
            get {
                return ResourceManager.GetString("ColumnTitle_Relationship", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Relationship Label.
        /// </summary>
        internal static string ColumnTitle_RelationshipLabel {
            get {
                return ResourceManager.GetString("ColumnTitle_RelationshipLabel", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Relationship Label {0}.
        /// </summary>
        internal static string ColumnTitle_RelationshipLabel_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_RelationshipLabel_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Relationship Type.
        /// </summary>
        internal static string ColumnTitle_RelationshipType {
            get {
                return ResourceManager.GetString("ColumnTitle_RelationshipType", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Relationship Type {0}.
        /// </summary>
        internal static string ColumnTitle_RelationshipType_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_RelationshipType_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Relationship {0}.
        /// </summary>
        internal static string ColumnTitle_Relationship_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_Relationship_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Resource.
        /// </summary>
        internal static string ColumnTitle_Resource {
            get {
                return ResourceManager.GetString("ColumnTitle_Resource", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Resource Cost.
        /// </summary>
        internal static string ColumnTitle_ResourceCost {
            get {
                return ResourceManager.GetString("ColumnTitle_ResourceCost", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Resource Cost {0}.
        /// </summary>
        internal static string ColumnTitle_ResourceCost_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_ResourceCost_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Resource Load.
        /// </summary>
        internal static string ColumnTitle_ResourceLoad {
            get {
                return ResourceManager.GetString("ColumnTitle_ResourceLoad", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Resource Load {0}.
        /// </summary>
        internal static string ColumnTitle_ResourceLoad_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_ResourceLoad_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Resource {0}.
        /// </summary>
        internal static string ColumnTitle_Resource_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_Resource_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Resources Cost.
        /// </summary>
        internal static string ColumnTitle_ResourcesCost {
            get {
                return ResourceManager.GetString("ColumnTitle_ResourcesCost", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Start Date.
        /// </summary>
        internal static string ColumnTitle_StartDate {
            get {
                return ResourceManager.GetString("ColumnTitle_StartDate", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Tag.
        /// </summary>
        internal static string ColumnTitle_Tag {
            get {
                return ResourceManager.GetString("ColumnTitle_Tag", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Tags: {0}.
        /// </summary>
        internal static string ColumnTitle_Tags_Format {
            get {
                return ResourceManager.GetString("ColumnTitle_Tags_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Total Cost.
        /// </summary>
        internal static string ColumnTitle_TotalCost {
            get {
                return ResourceManager.GetString("ColumnTitle_TotalCost", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Predecessor.
        /// </summary>
        internal static string DependencyDirection_Predecessor {
            get {
                return ResourceManager.GetString("DependencyDirection_Predecessor", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Successor.
        /// </summary>
        internal static string DependencyDirection_Successor {
            get {
                return ResourceManager.GetString("DependencyDirection_Successor", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to The selection holds no data to import..
        /// </summary>
        internal static string Error_EmptySelection {
            get {
                return ResourceManager.GetString("Error_EmptySelection", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to &quot;{0}&quot; is not a cell address (for example A1)..
        /// </summary>
        internal static string Error_InvalidCellAddress {
            get {
                return ResourceManager.GetString("Error_InvalidCellAddress", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Choose a column of the sheet..
        /// </summary>
        internal static string Error_InvalidColumnName {
            get {
                return ResourceManager.GetString("Error_InvalidColumnName", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to &quot;{0}&quot; is not a range address (for example A1:D20)..
        /// </summary>
        internal static string Error_InvalidRangeAddress {
            get {
                return ResourceManager.GetString("Error_InvalidRangeAddress", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Choose a row of the sheet..
        /// </summary>
        internal static string Error_InvalidRowName {
            get {
                return ResourceManager.GetString("Error_InvalidRowName", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to The file &quot;{0}&quot; could not be read..
        /// </summary>
        internal static string Error_ReadFile {
            get {
                return ResourceManager.GetString("Error_ReadFile", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Excel.
        /// </summary>
        internal static string ExcelDisplayName {
            get {
                return ResourceManager.GetString("ExcelDisplayName", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Export to Excel.
        /// </summary>
        internal static string ExcelExportDisplayName {
            get {
                return ResourceManager.GetString("ExcelExportDisplayName", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Excel Workbook ({0}).
        /// </summary>
        internal static string ExcelFilter_Format {
            get {
                return ResourceManager.GetString("ExcelFilter_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Import from Excel.
        /// </summary>
        internal static string ExcelImportDisplayName {
            get {
                return ResourceManager.GetString("ExcelImportDisplayName", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Floating Topic: {0}.
        /// </summary>
        internal static string FloatingTopic_Format {
            get {
                return ResourceManager.GetString("FloatingTopic_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Excel and CSV files.
        /// </summary>
        internal static string ImportFilter {
            get {
                return ResourceManager.GetString("ImportFilter", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Import from Excel.
        /// </summary>
        internal static string ImportTransactionName {
            get {
                return ResourceManager.GetString("ImportTransactionName", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Keep equal topics apart.
        /// </summary>
        internal static string LevelOption_AllowDuplicates {
            get {
                return ResourceManager.GetString("LevelOption_AllowDuplicates", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Skip empty cells.
        /// </summary>
        internal static string LevelOption_SkipEmptyCells {
            get {
                return ResourceManager.GetString("LevelOption_SkipEmptyCells", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0} - {1}.
        /// </summary>
        internal static string LevelOptions_Title_Format {
            get {
                return ResourceManager.GetString("LevelOptions_Title_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Main Topic: {0}.
        /// </summary>
        internal static string MainTopic_Format {
            get {
                return ResourceManager.GetString("MainTopic_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Yes.
        /// </summary>
        internal static string Milestone_Yes {
            get {
                return ResourceManager.GetString("Milestone_Yes", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Notes of {0}.
        /// </summary>
        internal static string NoteSheet_Format {
            get {
                return ResourceManager.GetString("NoteSheet_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Topic: {0}.
        /// </summary>
        internal static string OtherTopic_Format {
            get {
                return ResourceManager.GetString("OtherTopic_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Import presets (*.json)|*.json.
        /// </summary>
        internal static string PresetFilter {
            get {
                return ResourceManager.GetString("PresetFilter", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Priority 1.
        /// </summary>
        internal static string Priority1 {
            get {
                return ResourceManager.GetString("Priority1", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Priority 2.
        /// </summary>
        internal static string Priority2 {
            get {
                return ResourceManager.GetString("Priority2", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Priority 3.
        /// </summary>
        internal static string Priority3 {
            get {
                return ResourceManager.GetString("Priority3", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Priority 4.
        /// </summary>
        internal static string Priority4 {
            get {
                return ResourceManager.GetString("Priority4", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Priority 5.
        /// </summary>
        internal static string Priority5 {
            get {
                return ResourceManager.GetString("Priority5", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Priority 6.
        /// </summary>
        internal static string Priority6 {
            get {
                return ResourceManager.GetString("Priority6", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Priority 7.
        /// </summary>
        internal static string Priority7 {
            get {
                return ResourceManager.GetString("Priority7", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Priority 8.
        /// </summary>
        internal static string Priority8 {
            get {
                return ResourceManager.GetString("Priority8", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Priority 9.
        /// </summary>
        internal static string Priority9 {
            get {
                return ResourceManager.GetString("Priority9", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to No Priority.
        /// </summary>
        internal static string PriorityNone {
            get {
                return ResourceManager.GetString("PriorityNone", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0}% Complete.
        /// </summary>
        internal static string Progress_Format {
            get {
                return ResourceManager.GetString("Progress_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Automatic.
        /// </summary>
        internal static string PropertyFormat_Auto {
            get {
                return ResourceManager.GetString("PropertyFormat_Auto", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Yes/No.
        /// </summary>
        internal static string PropertyFormat_Boolean {
            get {
                return ResourceManager.GetString("PropertyFormat_Boolean", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Color.
        /// </summary>
        internal static string PropertyFormat_Color {
            get {
                return ResourceManager.GetString("PropertyFormat_Color", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Currency.
        /// </summary>
        internal static string PropertyFormat_Currency {
            get {
                return ResourceManager.GetString("PropertyFormat_Currency", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Date.
        /// </summary>
        internal static string PropertyFormat_Date {
            get {
                return ResourceManager.GetString("PropertyFormat_Date", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Date and Time.
        /// </summary>
        internal static string PropertyFormat_DateAndTime {
            get {
                return ResourceManager.GetString("PropertyFormat_DateAndTime", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to File or Folder Link.
        /// </summary>
        internal static string PropertyFormat_FileOrFolderLink {
            get {
                return ResourceManager.GetString("PropertyFormat_FileOrFolderLink", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Integer.
        /// </summary>
        internal static string PropertyFormat_Integer {
            get {
                return ResourceManager.GetString("PropertyFormat_Integer", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to List.
        /// </summary>
        internal static string PropertyFormat_List {
            get {
                return ResourceManager.GetString("PropertyFormat_List", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Masked Field.
        /// </summary>
        internal static string PropertyFormat_MaskedField {
            get {
                return ResourceManager.GetString("PropertyFormat_MaskedField", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Multi-line Text.
        /// </summary>
        internal static string PropertyFormat_MultiLineText {
            get {
                return ResourceManager.GetString("PropertyFormat_MultiLineText", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Percentage.
        /// </summary>
        internal static string PropertyFormat_Percentage {
            get {
                return ResourceManager.GetString("PropertyFormat_Percentage", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Decimal.
        /// </summary>
        internal static string PropertyFormat_Real {
            get {
                return ResourceManager.GetString("PropertyFormat_Real", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Text.
        /// </summary>
        internal static string PropertyFormat_Text {
            get {
                return ResourceManager.GetString("PropertyFormat_Text", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Time.
        /// </summary>
        internal static string PropertyFormat_Time {
            get {
                return ResourceManager.GetString("PropertyFormat_Time", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0} ({1}).
        /// </summary>
        internal static string PropertyName_Format {
            get {
                return ResourceManager.GetString("PropertyName_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Bidirectional.
        /// </summary>
        internal static string RelationshipType_Bidirectional {
            get {
                return ResourceManager.GetString("RelationshipType_Bidirectional", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Incoming.
        /// </summary>
        internal static string RelationshipType_Input {
            get {
                return ResourceManager.GetString("RelationshipType_Input", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Outgoing.
        /// </summary>
        internal static string RelationshipType_Output {
            get {
                return ResourceManager.GetString("RelationshipType_Output", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Subtopic: {0}.
        /// </summary>
        internal static string Subtopic_Format {
            get {
                return ResourceManager.GetString("Subtopic_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Choose a row.
        /// </summary>
        internal static string TagControl_HorizontalSourceCue {
            get {
                return ResourceManager.GetString("TagControl_HorizontalSourceCue", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Choose a column.
        /// </summary>
        internal static string TagControl_VerticalSourceCue {
            get {
                return ResourceManager.GetString("TagControl_VerticalSourceCue", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Tags.
        /// </summary>
        internal static string TagDefaultGroupName {
            get {
                return ResourceManager.GetString("TagDefaultGroupName", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to General group ({0}).
        /// </summary>
        internal static string TagOption_Default_Format {
            get {
                return ResourceManager.GetString("TagOption_Default_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Header cell ({0}).
        /// </summary>
        internal static string TagOption_Header_Format {
            get {
                return ResourceManager.GetString("TagOption_Header_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Sheet name ({0}).
        /// </summary>
        internal static string TagOption_Sheet_Format {
            get {
                return ResourceManager.GetString("TagOption_Sheet_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Finish to Finish.
        /// </summary>
        internal static string TaskDependency_FinishToFinish {
            get {
                return ResourceManager.GetString("TaskDependency_FinishToFinish", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Finish to Start.
        /// </summary>
        internal static string TaskDependency_FinishToStart {
            get {
                return ResourceManager.GetString("TaskDependency_FinishToStart", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to None.
        /// </summary>
        internal static string TaskDependency_None {
            get {
                return ResourceManager.GetString("TaskDependency_None", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Start to Finish.
        /// </summary>
        internal static string TaskDependency_StartToFinish {
            get {
                return ResourceManager.GetString("TaskDependency_StartToFinish", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Start to Start.
        /// </summary>
        internal static string TaskDependency_StartToStart {
            get {
                return ResourceManager.GetString("TaskDependency_StartToStart", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Hours.
        /// </summary>
        internal static string TaskDurationUnit_Hours {
            get {
                return ResourceManager.GetString("TaskDurationUnit_Hours", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Minutes.
        /// </summary>
        internal static string TaskDurationUnit_Minutes {
            get {
                return ResourceManager.GetString("TaskDurationUnit_Minutes", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Months.
        /// </summary>
        internal static string TaskDurationUnit_Months {
            get {
                return ResourceManager.GetString("TaskDurationUnit_Months", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Weeks.
        /// </summary>
        internal static string TaskDurationUnit_Weeks {
            get {
                return ResourceManager.GetString("TaskDurationUnit_Weeks", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Days.
        /// </summary>
        internal static string TaskDurationUnit_Workdays {
            get {
                return ResourceManager.GetString("TaskDurationUnit_Workdays", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Add Level.
        /// </summary>
        internal static string Wizard_AddLevel {
            get {
                return ResourceManager.GetString("Wizard_AddLevel", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Add number columns as properties.
        /// </summary>
        internal static string Wizard_AutoAddNumericalProperties {
            get {
                return ResourceManager.GetString("Wizard_AutoAddNumericalProperties", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Sum number properties on parent topics.
        /// </summary>
        internal static string Wizard_AutoSumOnProperties {
            get {
                return ResourceManager.GetString("Wizard_AutoSumOnProperties", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to &lt; Back.
        /// </summary>
        internal static string Wizard_Back {
            get {
                return ResourceManager.GetString("Wizard_Back", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0}: {1}.
        /// </summary>
        internal static string Wizard_Column_Format {
            get {
                return ResourceManager.GetString("Wizard_Column_Format", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Finish.
        /// </summary>
        internal static string Wizard_Finish {
            get {
                return ResourceManager.GetString("Wizard_Finish", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Header cell:.
        /// </summary>
        internal static string Wizard_HeaderCell {
            get {
                return ResourceManager.GetString("Wizard_HeaderCell", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Next &gt;.
        /// </summary>
        internal static string Wizard_Next {
            get {
                return ResourceManager.GetString("Wizard_Next", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Options.
        /// </summary>
        internal static string Wizard_Options {
            get {
                return ResourceManager.GetString("Wizard_Options", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Records:.
        /// </summary>
        internal static string Wizard_Orientation {
            get {
                return ResourceManager.GetString("Wizard_Orientation", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to In columns.
        /// </summary>
        internal static string Wizard_OrientationHorizontal {
            get {
                return ResourceManager.GetString("Wizard_OrientationHorizontal", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to In rows.
        /// </summary>
        internal static string Wizard_OrientationVertical {
            get {
                return ResourceManager.GetString("Wizard_OrientationVertical", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Load Preset....
        /// </summary>
        internal static string Wizard_PresetLoad {
            get {
                return ResourceManager.GetString("Wizard_PresetLoad", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Save Preset....
        /// </summary>
        internal static string Wizard_PresetSave {
            get {
                return ResourceManager.GetString("Wizard_PresetSave", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Presets.
        /// </summary>
        internal static string Wizard_Presets {
            get {
                return ResourceManager.GetString("Wizard_Presets", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Range (empty: whole sheet):.
        /// </summary>
        internal static string Wizard_Range {
            get {
                return ResourceManager.GetString("Wizard_Range", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Sheet:.
        /// </summary>
        internal static string Wizard_Sheet {
            get {
                return ResourceManager.GetString("Wizard_Sheet", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Show advanced options.
        /// </summary>
        internal static string Wizard_ShowAdvancedOptions {
            get {
                return ResourceManager.GetString("Wizard_ShowAdvancedOptions", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Import from Excel - {0}.
        /// </summary>
        internal static string Wizard_Title_Format {
            get {
                return ResourceManager.GetString("Wizard_Title_Format", resourceCulture);
            }
        }
    }
}
