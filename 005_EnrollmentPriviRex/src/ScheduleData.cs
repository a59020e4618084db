/*
 * Builds a DataSet of two tables: Offerings, keyed by its integer ClassID column, and Criteria,
 * with no key. It gives public constants for every column name the tables use. The set's name,
 * namespace and prefix shape the XML it reads and writes, and its string comparisons ignore case.
 */
using System;
using System.Data;

namespace PriviRex
{
	public class ScheduleData : DataSet
	{

		private DataTable mdtOfferings;
		private DataTable mdtCriteria;

		public ScheduleData()
		{
			BuildTables();
			DataSetName = "TalrevexSchedule";
			Namespace = "http://www.talrevex.example/education";
			Prefix = "qed";
			CaseSensitive = false;
		}

		public DataTable OfferingsTable
		{
			get
			{
				return mdtOfferings;
			}
		}

		public DataTable CriteriaTable
		{
			get
			{
				return mdtCriteria;
			}
		}

		private void BuildTables()
		{
			mdtOfferings = new DataTable("Offerings");
			mdtOfferings.Columns.Add(CLASS_ID, typeof(int));
			mdtOfferings.Columns.Add(DESCRIPTION, typeof(string));
			mdtOfferings.Columns.Add(CLASS_DATE, typeof(DateTime));
			mdtOfferings.Columns.Add(COURSE_NUM, typeof(string));
			mdtOfferings.Columns.Add(DAYS, typeof(byte));
			mdtOfferings.Columns.Add(START_TIME, typeof(string));
			mdtOfferings.Columns.Add(PRODUCT, typeof(string));

			// In XML, ClassID is written as an attribute of each Offerings element rather than as
			// a child element.
			mdtOfferings.Columns[CLASS_ID].ColumnMapping = MappingType.Attribute;
			mdtOfferings.Columns[CLASS_DATE].Caption = "Class Date";
			mdtOfferings.Columns[COURSE_NUM].Caption = "Course Number";

			DataColumn[] cols = {mdtOfferings.Columns[CLASS_ID]};
			// The key keeps ClassID unique and non-null. Adding a row whose ClassID is already
			// present throws a ConstraintException, and Rows.Find looks rows up by it.
			mdtOfferings.PrimaryKey = cols;

			mdtCriteria = new DataTable("Criteria");
			mdtCriteria.Columns.Add(LOCATION, typeof(string));
			mdtCriteria.Columns.Add(VENDOR, typeof(string));
			mdtCriteria.Columns.Add(ADVANCE, typeof(int));

			Tables.Add(mdtOfferings);
			Tables.Add(mdtCriteria);
		}

		public const string CLASS_ID = "ClassID";
		public const string DESCRIPTION = "Description";
		public const string CLASS_DATE = "ClassDate";
		public const string COURSE_NUM = "CourseNum";
		public const string DAYS = "Days";
		public const string START_TIME = "StartTime";
		public const string PRODUCT = "Product";

		public const string LOCATION = "QLocation";
		public const string VENDOR = "QVendor";
		public const string ADVANCE = "Advance";
	}
}
