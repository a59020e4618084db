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
			DataColumnCollection dccol1 = mdtOfferings.Columns;
			dccol1.Add(CLASS_ID, typeof(int));
			dccol1.Add(DESCRIPTION, typeof(string));
			dccol1.Add(CLASS_DATE, typeof(DateTime));
			dccol1.Add(COURSE_NUM, typeof(string));
			dccol1.Add(DAYS, typeof(byte));
			dccol1.Add(START_TIME, typeof(string));
			dccol1.Add(PRODUCT, typeof(string));

			DataTable loc_dt1 = mdtOfferings;
			loc_dt1.Columns[CLASS_ID].ColumnMapping = MappingType.Attribute;
			loc_dt1.Columns[CLASS_DATE].Caption = "Class Date";
			loc_dt1.Columns[COURSE_NUM].Caption = "Course Number";

			DataColumn[] cols = {mdtOfferings.Columns[CLASS_ID]};
			mdtOfferings.PrimaryKey = cols;

			mdtCriteria = new DataTable("Criteria");
			DataColumnCollection dccol2 = mdtCriteria.Columns;
			dccol2.Add(LOCATION, typeof(string));
			dccol2.Add(VENDOR, typeof(string));
			dccol2.Add(ADVANCE, typeof(int));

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
