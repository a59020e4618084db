/*
 * Builds a data set holding one Class table of course records, keyed by a hidden EnrollID so each
 * enrollment has at most one row. BuildTables attaches a ColumnChanging handler to that table, so
 * every change to CourseDesc passes through TranscriptColChanging, which cuts it to 255 characters
 * and reports the cut through the ValidationWarning event. The constructor then sets XML naming
 * and makes string comparisons case-insensitive.
 */
using VB = Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;

namespace PriviRex
{
	public class TranscriptData : DataSet
	{

		private DataTable mdtClass;

		public TranscriptData()
		{
			BuildTables();
			DataSetName = "TalrevexTranscript";
			Namespace = "http://www.talrevex.example/education";
			Prefix = "qed";
			CaseSensitive = false;
		}

		public DataTable ClassTable
		{
			get
			{
				return mdtClass;
			}
		}

		public delegate void ValidationWarningEventHandler(string pMessage);
		public event ValidationWarningEventHandler ValidationWarning;

		/// <summary>
		/// Runs before a column value is stored, so replacing e.ProposedValue changes what the row
		/// keeps. Example: a 300-character description is stored as its first 255 characters, and
		/// subscribers get a message with both texts; with no subscribers the value is still cut,
		/// silently.
		/// </summary>
		private void TranscriptColChanging(object sender, DataColumnChangeEventArgs e)
		{

            // Compares the column name exactly, with case, so only the CourseDesc column is
            // checked; other columns pass through unchanged.
            if (String.Compare(e.Column.ColumnName, COURSE_DESC, false) == 0)
            {
                if (VB.Strings.Len(e.ProposedValue) > 255)
                {
                    string original_course_desc;
                    original_course_desc = StringType.FromObject(e.ProposedValue);
                    e.ProposedValue = VB.Strings.Left(StringType.FromObject(e.ProposedValue), 255);
                    if (ValidationWarning != null)
                    {
                        ValidationWarning("The CourseDesc '" + original_course_desc + "' was truncated to '"
                            + StringType.FromObject(e.ProposedValue) + "'");
                    }
                }
            }
            
		}


		private void BuildTables()
		{

			mdtClass = new DataTable("Class");

            mdtClass.Columns.Add(STUDENT_ID, typeof(int));
            mdtClass.Columns.Add(ENROLL_ID, typeof(int));
            mdtClass.Columns.Add(CLASS_DATE, typeof(DateTime));
            mdtClass.Columns.Add(CITY, typeof(string));
            mdtClass.Columns.Add(INSTRUCTOR, typeof(string));
            mdtClass.Columns.Add(INS_EMAIL, typeof(string));
            mdtClass.Columns.Add(VENDOR_NAME, typeof(string));
            mdtClass.Columns.Add(COURSE_NUM, typeof(string));
            mdtClass.Columns.Add(COURSE_DESC, typeof(string));
            mdtClass.Columns.Add(DAYS, typeof(byte));
            mdtClass.Columns.Add(ORGANIZATION, typeof(string));

            mdtClass.Columns[STUDENT_ID].ColumnMapping = MappingType.Attribute;
            // EnrollID is hidden from XML yet is the primary key, so it must be present and unique
            // in every row even though written output never shows it.
            mdtClass.Columns[ENROLL_ID].ColumnMapping = MappingType.Hidden;
            mdtClass.Columns[CLASS_DATE].AllowDBNull = false;
            mdtClass.Columns[CLASS_DATE].Caption = "Class Date";
            mdtClass.Columns[CITY].AllowDBNull = false;
            mdtClass.Columns[COURSE_NUM].AllowDBNull = false;
            // New rows get 0 days when no value is given.
            mdtClass.Columns[DAYS].DefaultValue = 0;
            mdtClass.Columns[VENDOR_NAME].Caption = "Vendor Name";
            mdtClass.Columns[COURSE_NUM].Caption = "Course Number";
            mdtClass.Columns[COURSE_DESC].Caption = "Description";
            mdtClass.Columns[ORGANIZATION].Caption = "Your Organization";

			DataColumn[] cols = {mdtClass.Columns[ENROLL_ID]};
			mdtClass.PrimaryKey = cols;
			
			mdtClass.ColumnChanging += new DataColumnChangeEventHandler(TranscriptColChanging);
			Tables.Add(mdtClass);
		}
		
		public const string STUDENT_ID = "StudentID";
		public const string ENROLL_ID = "EnrollID";
		public const string CLASS_DATE = "Date";
		public const string CITY = "City";
		public const string INSTRUCTOR = "Instructor";
		public const string INS_EMAIL = "InstructorEmail";
		public const string VENDOR_NAME = "VendorName";
		public const string COURSE_NUM = "CourseNum";
		public const string COURSE_DESC = "CourseDesc";
		public const string DAYS = "Days";
		public const string ORGANIZATION = "StudentOrganization";
	} 
}
