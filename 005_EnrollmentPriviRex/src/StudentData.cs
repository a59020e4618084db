using VB = Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.ComponentModel.Design;

namespace PriviRex
{
	public class StudentData : DataSet
	{

		private DataTable mdtStudent;
		public StudentData()
		{

            BuildTables();
			DataSetName = "TalrevexStudent";
			Namespace = "http://www.talrevex.example/education";
			Prefix = "qed";
			CaseSensitive = false;
		}

		public DataTable StudentTable
		{
			get
			{
				return mdtStudent;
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
    

		private void  BuildTables()
		{
            mdtStudent = new DataTable("Student");
            DataTable loc_dt1 = mdtStudent;
            DataColumnCollection loc_dccom1 = loc_dt1.Columns;
            loc_dccom1.Add(STUDENT_ID, typeof(int));
            loc_dccom1.Add(FIRST_NAME, typeof(string));
            loc_dccom1.Add(LAST_NAME, typeof(string));
            loc_dccom1.Add(ORGANIZATION, typeof(string));
            loc_dccom1.Add(EMAIL, typeof(string));
            loc_dccom1.Add(ADDRESS, typeof(string));
            loc_dccom1.Add(CITY, typeof(string));
            loc_dccom1.Add(STATE, typeof(string));
            loc_dccom1.Add(ZIP_CODE, typeof(string));
            loc_dccom1.Add(PHONE, typeof(string));
			
			DataTable loc_dt2 = mdtStudent;

            loc_dt2.Columns[STUDENT_ID].ColumnMapping = MappingType.Attribute;
            loc_dt2.Columns[STUDENT_ID].Unique = true;
            loc_dt2.Columns[LAST_NAME].AllowDBNull = false;

            loc_dt2.Columns[LAST_NAME].Caption = "Last Name";
            loc_dt2.Columns[FIRST_NAME].Caption = "First Name";
            loc_dt2.Columns[ZIP_CODE].Caption = "Postal Code";
            loc_dt2.Columns[ORGANIZATION].Caption = ORGANIZATION;

			Tables.Add(mdtStudent);
		}
		
		public const string STUDENT_ID = "StudentID";
		public const string FIRST_NAME = "FName";
		public const string LAST_NAME = "LName";
		public const string ORGANIZATION = "Organization";
		public const string ADDRESS = "Address";
		public const string EMAIL = "Email";
		public const string CITY = "City";
		public const string STATE = "State";
		public const string ZIP_CODE = "ZipCode";
		public const string PHONE = "Phone";
	} 
}
