/*
 * Checks the DataSet-based types and a console program: one test captures the printed schema and
 * data, one test checks nesting in the XML, one test checks that a long value is cut short with a
 * warning, and one test checks that a required column is enforced. Each test builds rows in memory
 * and asserts on the resulting text, value or exception. No test depends on another, but the
 * console test swaps the process-wide standard streams.
 */
using System;
using System.Data;
using System.IO;
using System.Reflection;
using PriviRex;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// Tests in this assembly run one after another, because the console test below swaps the global
/// Console streams and a parallel test could write into the captured output.
/// </summary>
public class DataSetTests {

    [Fact]
    public void ConsoleApplication1PrintsScheduleSchemaThenCriteriaRow() {
        // Keep the real streams so the finally block can restore them even if Main throws.
        TextWriter lOut = Console.Out;
        TextReader lIn = Console.In;
        StringWriter lWriter = new StringWriter();
        try {
            Console.SetOut(lWriter);
            // Empty input makes any console read by Main get end of input at once instead of
            // blocking.
            Console.SetIn(new StringReader(""));
            Type lModule = Assembly.Load("ConsoleApplication1").GetType("ConsoleApplication1.Module1");
            lModule.GetMethod("Main").Invoke(null, null);
        } finally {
            Console.SetOut(lOut);
            Console.SetIn(lIn);
        }
        string lText = lWriter.ToString();
        // Everything before the end of the schema is schema and everything after is data, so each
        // assert checks its half only.
        int lData = lText.IndexOf("</xs:schema>");
        Assert.True(lData > 0);
        Assert.Contains("name=\"Offerings\"", lText.Substring(0, lData));
        Assert.Contains("name=\"Criteria\"", lText.Substring(0, lData));
        Assert.Contains("<QLocation>KC</QLocation>", lText.Substring(lData));
        Assert.Contains("<QVendor>Microsoft</QVendor>", lText.Substring(lData));
        Assert.Contains("<Advance>30</Advance>", lText.Substring(lData));
    }

    [Fact]
    public void EnrollmentNestsStudentAndContactInfoWithoutHiddenKeys() {
        EnrollmentData lData = new EnrollmentData();
        DataRow lEnroll = lData.EnrollmentTable.NewRow();
        lEnroll["ClassID"] = 7;
        lEnroll["WebEnroll"] = "Y";
        lEnroll["PaymentType"] = "Card";
        lData.EnrollmentTable.Rows.Add(lEnroll);
        DataRow lStudent = lData.Tables["Student"].NewRow();
        // The child row gets the key that the added Enrollment row holds, which links the Student
        // row to it. Student_Id links ContactInfo the same way.
        lStudent["Enroll_Id"] = lEnroll["Enroll_Id"];
        lStudent["StudentID"] = 0;
        lStudent["LName"] = "Doe";
        lData.Tables["Student"].Rows.Add(lStudent);
        DataRow lContact = lData.Tables["ContactInfo"].NewRow();
        lContact["Student_Id"] = lStudent["Student_Id"];
        lContact["Email"] = "doe@example.test";
        lData.Tables["ContactInfo"].Rows.Add(lContact);

        string lXml = lData.GetXml();
        int lEnrollAt = lXml.IndexOf("<Enrollment ");
        int lStudentAt = lXml.IndexOf("<Student ");
        int lContactAt = lXml.IndexOf("<ContactInfo>");
        Assert.True(lEnrollAt >= 0 && lEnrollAt < lStudentAt && lStudentAt < lContactAt);
        Assert.True(lContactAt < lXml.IndexOf("</Student>") && lXml.IndexOf("</Student>") < lXml.IndexOf("</Enrollment>"));
        Assert.Contains("ClassID=\"7\"", lXml);
        // The link columns must not appear anywhere in the XML, as either attributes or elements.
        Assert.DoesNotContain("Enroll_Id", lXml);
        Assert.DoesNotContain("Student_Id", lXml);
    }

    [Fact]
    public void TranscriptCutsLongCourseDescAndWarns() {
        TranscriptData lData = new TranscriptData();
        string lWarning = null;
        lData.ValidationWarning += delegate (string pMessage) { lWarning = pMessage; };
        DataRow lRow = lData.ClassTable.NewRow();
        string lLong = new string('x', 300);
        lRow["CourseDesc"] = lLong;
        // Setting the value cuts it at once: 300 characters are stored as 255, and the warning
        // holds the full text and the cut text.
        Assert.Equal(255, lRow["CourseDesc"].ToString().Length);
        Assert.Equal("The CourseDesc '" + lLong + "' was truncated to '" + new string('x', 255) + "'", lWarning);

        lWarning = null;
        // A value within the limit is stored as given and raises no warning.
        lRow["CourseDesc"] = "short";
        Assert.Equal("short", lRow["CourseDesc"]);
        Assert.Null(lWarning);
    }

    [Fact]
    public void StudentRefusesRowWithoutLastName() {
        StudentData lData = new StudentData();
        DataRow lRow = lData.StudentTable.NewRow();
        lRow["FName"] = "Ann";
        // The row is refused when it is added, not when it is created or filled, because LName is
        // still null.
        Assert.Throws<NoNullAllowedException>(() => lData.StudentTable.Rows.Add(lRow));
    }
}
