/*
 * Builds a flat, single-table data set for student records, where name and contact fields sit on
 * one Student row rather than in related tables. The constructor builds the table, then sets the
 * XML name, namespace and prefix and makes string comparisons case-insensitive.
 */
using System;
using System.Data;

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
		public event ValidationWarningEventHandler ValidationWarning;
    

		private void  BuildTables()
		{
            mdtStudent = new DataTable("Student");
            mdtStudent.Columns.Add(STUDENT_ID, typeof(int));
            mdtStudent.Columns.Add(FIRST_NAME, typeof(string));
            mdtStudent.Columns.Add(LAST_NAME, typeof(string));
            mdtStudent.Columns.Add(ORGANIZATION, typeof(string));
            mdtStudent.Columns.Add(EMAIL, typeof(string));
            mdtStudent.Columns.Add(ADDRESS, typeof(string));
            mdtStudent.Columns.Add(CITY, typeof(string));
            mdtStudent.Columns.Add(STATE, typeof(string));
            mdtStudent.Columns.Add(ZIP_CODE, typeof(string));
            mdtStudent.Columns.Add(PHONE, typeof(string));

            // StudentID is written as an XML attribute and must be unique across rows, but it is
            // not the primary key, so Rows.Find cannot look rows up by it.
            mdtStudent.Columns[STUDENT_ID].ColumnMapping = MappingType.Attribute;
            mdtStudent.Columns[STUDENT_ID].Unique = true;
            // LName is the only required column; adding a row without it throws.
            mdtStudent.Columns[LAST_NAME].AllowDBNull = false;

            mdtStudent.Columns[LAST_NAME].Caption = "Last Name";
            mdtStudent.Columns[FIRST_NAME].Caption = "First Name";
            mdtStudent.Columns[ZIP_CODE].Caption = "Postal Code";
            mdtStudent.Columns[ORGANIZATION].Caption = ORGANIZATION;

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
