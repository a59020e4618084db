using VB = Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.ComponentModel.Design;

namespace PriviRex
{
	public class EnrollmentData : DataSet
	{

		private DataTable mdtEnrollment;
		private DataTable mdtStudent;
		private DataTable mdtContactInfo;

		private DataRelation mdrEnrollment_Student;
		private DataRelation mdrStudent_ContactInfo;

		public EnrollmentData()
		{
			BuildTables();
			AddRelations();
			DataSetName = "TalrevexEnrollment";
			Namespace = "http://www.talrevex.example/education";
			Prefix = "qed";
			CaseSensitive = false;
		}
		
		public DataTable EnrollmentTable
		{
			get
			{
				return mdtEnrollment;
			}
		}
		
		private void AddRelations()
		{
			mdtStudent.Constraints.Add(new ForeignKeyConstraint("Enrollment_Student", mdtEnrollment.Columns["Enroll_Id"], mdtStudent.Columns["Enroll_Id"]));
			mdtContactInfo.Constraints.Add(new ForeignKeyConstraint("Student_ContactInfo", mdtStudent.Columns["Student_Id"], mdtContactInfo.Columns["Student_Id"]));

			mdrEnrollment_Student = new DataRelation("Enrollment_Student", mdtEnrollment.Columns["Enroll_Id"], mdtStudent.Columns["Enroll_Id"]);
			mdrEnrollment_Student.Nested = true;
			Relations.Add(mdrEnrollment_Student);
			
			mdrStudent_ContactInfo = new DataRelation("Student_ContactInfo", mdtStudent.Columns["Student_Id"], mdtContactInfo.Columns["Student_Id"]);
			mdrStudent_ContactInfo.Nested = true;
			Relations.Add(mdrStudent_ContactInfo);
		}

		private void  BuildTables()
		{

            mdtEnrollment = new DataTable("Enrollment");
            DataTable loc_dt1, loc_dt2, loc_dt3;
            DataColumn[] cols;

            DataColumnCollection dccom1 = mdtEnrollment.Columns;
            dccom1.Add("Enroll_Id", typeof(int));
            dccom1.Add(CLASS_ID, typeof(int));
            dccom1.Add(WEB_ENROLL, typeof(string));
            dccom1.Add(PAYMENT_TYPE, typeof(string));
            dccom1.Add(COST, typeof(decimal));

            mdtStudent = new DataTable("Student");
            DataColumnCollection dccom2 = mdtStudent.Columns;
            dccom2.Add("Enroll_Id", typeof(int));
            dccom2.Add("Student_Id", typeof(int));
            dccom2.Add(STUDENT_ID, typeof(int));
            dccom2.Add(FIRST_NAME, typeof(string));
            dccom2.Add(LAST_NAME, typeof(string));
            dccom2.Add(ORGANIZATION, typeof(string));
            dccom2.Add(COMMENTS, typeof(string));
            dccom2.Add(EXISTING, typeof(string));

            mdtContactInfo = new DataTable("ContactInfo");
            DataColumnCollection dccom3 = mdtContactInfo.Columns;
            dccom3.Add("Student_Id", typeof(int));
            dccom3.Add(ADDRESS, typeof(string));
            dccom3.Add(CITY, typeof(string));
            dccom3.Add(STATE, typeof(string));
            dccom3.Add(ZIP_CODE, typeof(string));
            dccom3.Add(PHONE, typeof(string));
            dccom3.Add(EMAIL, typeof(string));


            loc_dt1 = mdtEnrollment;
            loc_dt1.Columns["Enroll_Id"].ColumnMapping = MappingType.Hidden;
            loc_dt1.Columns["Enroll_Id"].AutoIncrement = true;
            loc_dt1.Columns["Enroll_Id"].AllowDBNull = false;
            loc_dt1.Columns["Enroll_Id"].Unique = true;
            loc_dt1.Columns[CLASS_ID].ColumnMapping = MappingType.Attribute;
            loc_dt1.Columns[WEB_ENROLL].ColumnMapping = MappingType.Attribute;
            loc_dt1.Columns[PAYMENT_TYPE].ColumnMapping = MappingType.Attribute;
            loc_dt1.Columns[CLASS_ID].AllowDBNull = false;
            loc_dt1.Columns[WEB_ENROLL].AllowDBNull = false;
            loc_dt1.Columns[PAYMENT_TYPE].AllowDBNull = false;
			
			cols = new DataColumn[1];
            cols[0] = loc_dt1.Columns["Enroll_Id"];
			loc_dt1.PrimaryKey = cols;
			

            loc_dt2 = mdtStudent;
            loc_dt2.Columns["Enroll_Id"].ColumnMapping = MappingType.Hidden;
            loc_dt2.Columns["Student_Id"].ColumnMapping = MappingType.Hidden;
            loc_dt2.Columns["Student_Id"].AutoIncrement = true;
            loc_dt2.Columns["Student_Id"].AllowDBNull = false;
            loc_dt2.Columns["Student_Id"].Unique = true;
            loc_dt2.Columns[STUDENT_ID].ColumnMapping = MappingType.Attribute;
            loc_dt2.Columns[EXISTING].ColumnMapping = MappingType.Attribute;
            loc_dt2.Columns[LAST_NAME].AllowDBNull = false;

            loc_dt2.Columns[LAST_NAME].Caption = "Last Name";
            loc_dt2.Columns[FIRST_NAME].Caption = "First Name";
            loc_dt2.Columns[ORGANIZATION].Caption = ORGANIZATION;

			cols = new DataColumn[1];
			cols[0] = loc_dt2.Columns["Student_Id"];
			loc_dt2.PrimaryKey = cols;
			

			loc_dt3 = mdtContactInfo;
            loc_dt3.Columns["Student_Id"].ColumnMapping = MappingType.Hidden;
            loc_dt3.Columns[ZIP_CODE].Caption = "Postal Code";

			Tables.Add(mdtEnrollment);
			Tables.Add(mdtStudent);
			Tables.Add(mdtContactInfo);
		}

		public const string CLASS_ID = "ClassID";
		public const string WEB_ENROLL = "WebEnroll";
		public const string PAYMENT_TYPE = "PaymentType";
		public const string COST = "Cost";

		public const string STUDENT_ID = "StudentID";
		public const string FIRST_NAME = "FName";
		public const string LAST_NAME = "LName";
		public const string ORGANIZATION = "Organization";
		public const string COMMENTS = "Comments";
		public const string EXISTING = "Existing";
		
		public const string ADDRESS = "Address";
		public const string EMAIL = "Email";
		public const string CITY = "City";
		public const string STATE = "State";
		public const string ZIP_CODE = "ZipCode";
		public const string PHONE = "Phone";

	}
}
