/*
 * Prints the ScheduleData schema, adds one criteria row, prints the data as XML, then waits for
 * Enter.
 */
using System;
using PriviRex;
using System.Data;

namespace ConsoleApplication1
{
    internal sealed class Module1
    {
        [STAThread()]
        public static void Main()
        {
            ScheduleData ds = new ScheduleData();
            ds.WriteXmlSchema(Console.Out);
            DataRow dr = ds.CriteriaTable.NewRow();
            dr["QLocation"] = "KC";
            dr["QVendor"] = "Microsoft";
            dr["Advance"] = 30;
            // Without this Add, the detached row from NewRow is left out of the XML.
            ds.CriteriaTable.Rows.Add(dr);
            ds.WriteXml(Console.Out);

            Console.ReadLine();
        }
    }
}
