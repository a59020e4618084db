/*
 * Builds an in-memory data set shaped for an enrollment XML document: one Enrollment row owns
 * Student rows, and each Student owns ContactInfo rows. The constructor first builds the three
 * tables and adds them to the set, then links them, because constraints and relations can only
 * join tables that already belong to this DataSet. The links use hidden, auto-incremented integer
 * keys, so they tie rows together in memory but are left out of written XML, where nesting alone
 * shows which student belongs to which enrollment. Public string constants name the visible
 * columns.
 */
using System;
using System.Data;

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
			// Set after the tables exist; the name, namespace and prefix shape the root element
			// when the set is written as XML, and CaseSensitive false makes string comparisons in
			// unique checks and Select filters ignore case.
			DataSetName = "TalrevexEnrollment";
			Namespace = "http://www.talrevex.example/education";
			Prefix = "qed";
			CaseSensitive = false;
		}
		
		/// <summary>
		/// Only the top table has a property; Student and ContactInfo rows are reached through
		/// Tables or through the relations from an Enrollment row.
		/// </summary>
		public DataTable EnrollmentTable
		{
			get
			{
				return mdtEnrollment;
			}
		}
		
		private void AddRelations()
		{
			// Each foreign key shares its name with the relation added below. Under the default
			// Cascade rules, deleting an Enrollment row removes its students, and they in turn
			// remove their contact rows. While constraints are enforced, a child row whose key has
			// no parent is rejected.
			mdtStudent.Constraints.Add(new ForeignKeyConstraint("Enrollment_Student", mdtEnrollment.Columns["Enroll_Id"], mdtStudent.Columns["Enroll_Id"]));
			mdtContactInfo.Constraints.Add(new ForeignKeyConstraint("Student_ContactInfo", mdtStudent.Columns["Student_Id"], mdtContactInfo.Columns["Student_Id"]));

			mdrEnrollment_Student = new DataRelation("Enrollment_Student", mdtEnrollment.Columns["Enroll_Id"], mdtStudent.Columns["Enroll_Id"]);
			// Nested makes WriteXml place each Student element inside its Enrollment element, and
			// each ContactInfo inside its Student, instead of listing the tables side by side.
			mdrEnrollment_Student.Nested = true;
			Relations.Add(mdrEnrollment_Student);
			
			mdrStudent_ContactInfo = new DataRelation("Student_ContactInfo", mdtStudent.Columns["Student_Id"], mdtContactInfo.Columns["Student_Id"]);
			mdrStudent_ContactInfo.Nested = true;
			Relations.Add(mdrStudent_ContactInfo);
		}

		private void  BuildTables()
		{

            mdtEnrollment = new DataTable("Enrollment");
            DataColumn[] cols;

            mdtEnrollment.Columns.Add("Enroll_Id", typeof(int));
            mdtEnrollment.Columns.Add(CLASS_ID, typeof(int));
            mdtEnrollment.Columns.Add(WEB_ENROLL, typeof(string));
            mdtEnrollment.Columns.Add(PAYMENT_TYPE, typeof(string));
            mdtEnrollment.Columns.Add(COST, typeof(decimal));

            mdtStudent = new DataTable("Student");
            mdtStudent.Columns.Add("Enroll_Id", typeof(int));
            mdtStudent.Columns.Add("Student_Id", typeof(int));
            mdtStudent.Columns.Add(STUDENT_ID, typeof(int));
            mdtStudent.Columns.Add(FIRST_NAME, typeof(string));
            mdtStudent.Columns.Add(LAST_NAME, typeof(string));
            mdtStudent.Columns.Add(ORGANIZATION, typeof(string));
            mdtStudent.Columns.Add(COMMENTS, typeof(string));
            mdtStudent.Columns.Add(EXISTING, typeof(string));

            mdtContactInfo = new DataTable("ContactInfo");
            mdtContactInfo.Columns.Add("Student_Id", typeof(int));
            mdtContactInfo.Columns.Add(ADDRESS, typeof(string));
            mdtContactInfo.Columns.Add(CITY, typeof(string));
            mdtContactInfo.Columns.Add(STATE, typeof(string));
            mdtContactInfo.Columns.Add(ZIP_CODE, typeof(string));
            mdtContactInfo.Columns.Add(PHONE, typeof(string));
            mdtContactInfo.Columns.Add(EMAIL, typeof(string));


            // The key is hidden from XML and generated on add: with the default seed 0 and step 1
            // the first enrollment gets 0 and the next 1, and student rows copy that value into
            // their own Enroll_Id to point at it.
            mdtEnrollment.Columns["Enroll_Id"].ColumnMapping = MappingType.Hidden;
            mdtEnrollment.Columns["Enroll_Id"].AutoIncrement = true;
            mdtEnrollment.Columns["Enroll_Id"].AllowDBNull = false;
            mdtEnrollment.Columns["Enroll_Id"].Unique = true;
            // These three become attributes on the Enrollment element and must have values before
            // a row is added; Cost has no mapping set, so it is written as a child element and may
            // be null.
            mdtEnrollment.Columns[CLASS_ID].ColumnMapping = MappingType.Attribute;
            mdtEnrollment.Columns[WEB_ENROLL].ColumnMapping = MappingType.Attribute;
            mdtEnrollment.Columns[PAYMENT_TYPE].ColumnMapping = MappingType.Attribute;
            mdtEnrollment.Columns[CLASS_ID].AllowDBNull = false;
            mdtEnrollment.Columns[WEB_ENROLL].AllowDBNull = false;
            mdtEnrollment.Columns[PAYMENT_TYPE].AllowDBNull = false;
			
			cols = new DataColumn[1];
            cols[0] = mdtEnrollment.Columns["Enroll_Id"];
			mdtEnrollment.PrimaryKey = cols;
			

            // Student carries a hidden internal key Student_Id, used only to link ContactInfo
            // rows, and a separate visible StudentID attribute; nothing here ties the two values
            // together.
            mdtStudent.Columns["Enroll_Id"].ColumnMapping = MappingType.Hidden;
            mdtStudent.Columns["Student_Id"].ColumnMapping = MappingType.Hidden;
            mdtStudent.Columns["Student_Id"].AutoIncrement = true;
            mdtStudent.Columns["Student_Id"].AllowDBNull = false;
            mdtStudent.Columns["Student_Id"].Unique = true;
            mdtStudent.Columns[STUDENT_ID].ColumnMapping = MappingType.Attribute;
            mdtStudent.Columns[EXISTING].ColumnMapping = MappingType.Attribute;
            mdtStudent.Columns[LAST_NAME].AllowDBNull = false;

            mdtStudent.Columns[LAST_NAME].Caption = "Last Name";
            mdtStudent.Columns[FIRST_NAME].Caption = "First Name";
            mdtStudent.Columns[ORGANIZATION].Caption = ORGANIZATION;

			cols = new DataColumn[1];
			cols[0] = mdtStudent.Columns["Student_Id"];
			mdtStudent.PrimaryKey = cols;
			

            // ContactInfo has no primary key of its own; it is reached only through the hidden
            // Student_Id pointing at its parent, so one student may have several contact rows.
            mdtContactInfo.Columns["Student_Id"].ColumnMapping = MappingType.Hidden;
            mdtContactInfo.Columns[ZIP_CODE].Caption = "Postal Code";

			Tables.Add(mdtEnrollment);
			Tables.Add(mdtStudent);
			Tables.Add(mdtContactInfo);
		}

		/// <summary>
		/// Column names for callers; the hidden key columns have no constants.
		/// </summary>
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
