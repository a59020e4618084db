using VB = Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.ComponentModel;
using System.ComponentModel.Design;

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
		private ValidationWarningEventHandler ValidationWarningEvent;
		public event ValidationWarningEventHandler ValidationWarning
		{
			add
			{
				ValidationWarningEvent = (ValidationWarningEventHandler) System.Delegate.Combine(ValidationWarningEvent, value);
			}
			remove
			{
				ValidationWarningEvent = (ValidationWarningEventHandler) System.Delegate.Remove(ValidationWarningEvent, value);
			}
		}

		private void TranscriptColChanging(object sender, DataColumnChangeEventArgs e)
		{

            string column_name;
			string sUserMsg;

            column_name = e.Column.ColumnName;

            if (String.Compare(column_name, COURSE_DESC, false) == 0)
            {
                if (VB.Strings.Len(e.ProposedValue) > 255)
                {
                    string original_course_desc;
                    original_course_desc = StringType.FromObject(e.ProposedValue);
                    e.ProposedValue = VB.Strings.Left(StringType.FromObject(e.ProposedValue), 255);
                    if (ValidationWarningEvent != null)
                    {
                        ValidationWarningEvent("The CourseDesc '" + original_course_desc + "' was truncated to '"
                            + StringType.FromObject(e.ProposedValue) + "'");
                    }
                }
            }
            
		}


		private void BuildTables()
		{

			mdtClass = new DataTable("Class");

            DataColumnCollection dccol1 = mdtClass.Columns;
            dccol1.Add(STUDENT_ID, typeof(int));
            dccol1.Add(ENROLL_ID, typeof(int));
            dccol1.Add(CLASS_DATE, typeof(DateTime));
            dccol1.Add(CITY, typeof(string));
            dccol1.Add(INSTRUCTOR, typeof(string));
            dccol1.Add(INS_EMAIL, typeof(string));
            dccol1.Add(VENDOR_NAME, typeof(string));
            dccol1.Add(COURSE_NUM, typeof(string));
            dccol1.Add(COURSE_DESC, typeof(string));
            dccol1.Add(DAYS, typeof(byte));
            dccol1.Add(ORGANIZATION, typeof(string));

            DataTable loc_dt1 = mdtClass;
            loc_dt1.Columns[STUDENT_ID].ColumnMapping = MappingType.Attribute;
            loc_dt1.Columns[ENROLL_ID].ColumnMapping = MappingType.Hidden;
            loc_dt1.Columns[CLASS_DATE].AllowDBNull = false;
            loc_dt1.Columns[CLASS_DATE].Caption = "Class Date";
            loc_dt1.Columns[CITY].AllowDBNull = false;
            loc_dt1.Columns[COURSE_NUM].AllowDBNull = false;
            loc_dt1.Columns[DAYS].DefaultValue = 0;
            loc_dt1.Columns[VENDOR_NAME].Caption = "Vendor Name";
            loc_dt1.Columns[COURSE_NUM].Caption = "Course Number";
            loc_dt1.Columns[COURSE_DESC].Caption = "Description";
            loc_dt1.Columns[ORGANIZATION].Caption = "Your Organization";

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
