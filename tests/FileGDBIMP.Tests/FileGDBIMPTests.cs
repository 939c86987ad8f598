/*
 * Tests run FileGDBIMP.exe as a separate process on a geodatabase written in the text layout the
 * FileGDB stub reads. Each test builds that geodatabase under its own temporary folder, and Export
 * runs the tool on "test.gdb" with the output base "out". Export then loads out.xsd and out.xml
 * into a DataSet, and the tests compare its tables with expected strings. The project table
 * _ALLPRJ_, the shared point table _ALLPTS_ and one table per feature class are checked against
 * each other.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

public class FileGDBIMPTests : IDisposable
{
    /// <summary>
    /// xUnit creates a new instance for each test, so each test gets a fresh GUID-named folder, and
    /// Dispose deletes it recursively afterwards. Directory.Delete throws if the folder does not
    /// exist, so every test must create it.
    /// </summary>
    private readonly string dir = Path.Combine(Path.GetTempPath(), "FileGDBIMP-" + Guid.NewGuid().ToString("N"));

    public void Dispose() { Directory.Delete(dir, true); }

    // Writes a feature class in the stand-in's layout: definition XML and rows ("OID|shape|values").
    private void FeatureClass(string folder, string name, string shapeType, bool hasZ, string fields, params string[] rows)
    {
        string path = Path.Combine(dir, folder);
        Directory.CreateDirectory(path);
        // The fields string is prefixed with OBJECTID and SHAPE, so each row must start with the
        // OID and then the shape text. For example, "CODE:Integer" yields three Field elements:
        // OBJECTID/OID, SHAPE/Geometry and CODE/Integer. No Length element is written, so the stub
        // gives each field length 0.
        string fieldXml = string.Concat(("OBJECTID:OID,SHAPE:Geometry," + fields).Split(',').Select(f =>
            "<Field><Name>" + f.Split(':')[0] + "</Name><Type>esriFieldType" + f.Split(':')[1] + "</Type></Field>"));
        // The WKID written here, 2056, is what the first test expects back as EpsCod.
        File.WriteAllText(Path.Combine(path, name + ".xml"), "<esri:DEFeatureClassInfo xmlns:esri=\"http://www.esri.com/schemas/ArcGIS/10.1\"><Name>" + name +
            "</Name><Fields><FieldArray>" + fieldXml + "</FieldArray></Fields><ShapeType>esriGeometry" + shapeType + "</ShapeType><HasZ>" +
            (hasZ ? "true" : "false") + "</HasZ><SpatialReference><WKID>2056</WKID></SpatialReference></esri:DEFeatureClassInfo>");
        File.WriteAllLines(Path.Combine(path, name + ".txt"), rows);
    }

    private int Run(params string[] args)
    {
        // Standard output is redirected and read to its end before WaitForExit, so the child
        // cannot block on a full pipe.
        ProcessStartInfo start = new ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FileGDBIMP.exe"),
            string.Join(" ", args.Select(a => "\"" + a + "\""))) { UseShellExecute = false, RedirectStandardOutput = true };
        using (Process process = Process.Start(start))
        {
            process.StandardOutput.ReadToEnd();
            process.WaitForExit();
            return process.ExitCode;
        }
    }

    private DataSet Export()
    {
        string output = Path.Combine(dir, "out");
        Assert.Equal(0, Run(Path.Combine(dir, "test.gdb"), output));
        DataSet result = new DataSet();
        result.ReadXmlSchema(output + ".xsd");
        result.ReadXml(output + ".xml");
        return result;
    }

    /// <summary>
    /// _CRDBEG_ and _CRDEND_ give a row's first and last point numbers in _ALLPTS_. For example,
    /// the first Lines part spans points 1 to 3, so this returns "1..3".
    /// </summary>
    private static string Range(DataRow row) { return row["_CRDBEG_"] + ".." + row["_CRDEND_"]; }

    [Fact]
    public void ExportsPointsPolylinePartsAndMultipointZ()
    {
        // The shape holds two parts split by ';': three points and then two. It should export as
        // two rows with the CODE value 7 repeated.
        FeatureClass("test.gdb", "Lines", "Polyline", false, "CODE:Integer", "1|0 0, 4 0, 4 3; 10 10, 12 11|7");
        FeatureClass("test.gdb", "Points", "Point", false, "NAME:String,ELEV:Double,SEEN:Date", "1|5 6|P1|410.5|2020-05-01", "2|7 8|P2|412|");
        FeatureClass("test.gdb", "Wells", "Multipoint", true, "DEPTH:SmallInteger", "1|20 21 1.5, 22 23 2.5|30");

        DataSet result = Export();

        Assert.Equal("test", result.DataSetName);
        DataRow[] projects = result.Tables["_ALLPRJ_"].Select();
        // Classes come out in ordinal name order, and the Multipoint class is expected with ShpTyp
        // Point.
        Assert.Equal(new[] { "Lines:Polyline:1", "Points:Point:2", "Wells:Point:1" }, projects.Select(r => r["TblNam"] + ":" + r["ShpTyp"] + ":" + r["RowCnt"]));
        // The Lines extent is computed over both parts: x from 0 to 12 and y from 0 to 11.
        Assert.Equal(new object[] { 0.0, 12.0, 0.0, 11.0, 2056 }, new[] { "EasMin", "EasMax", "NorMin", "NorMax", "EpsCod" }.Select(c => projects[0][c]));
        Assert.Equal(new object[] { 1.5, 2.5 }, new[] { "ElvMin", "ElvMax" }.Select(c => projects[2][c]));

        Assert.Equal(new[] { "1 0 0 0", "2 4 0 0", "3 4 3 0", "4 10 10 0", "5 12 11 0", "6 5 6 0", "7 7 8 0", "8 20 21 1.5", "9 22 23 2.5" },
            result.Tables["_ALLPTS_"].Select().Select(r => string.Join(" ", r.ItemArray.Select(v => Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)))));
        Assert.Equal(new[] { "1..3 1 of 2 7", "4..5 2 of 2 7" }, result.Tables["Lines"].Select().Select(r => Range(r) + " " + r["Shape_Part"] + " " + r["CODE"]));
        Assert.Equal(new[] { "6..6 1 P1 410.5", "7..7 2 P2 412" }, result.Tables["Points"].Select().Select(r => Range(r) + " " + r["OBJECTID"] + " " + r["NAME"] + " " + r["ELEV"]));
        Assert.False(result.Tables["Points"].Columns.Contains("Shape_Part"));
        // SEEN is expected null in every row, including P1, whose row holds a date string.
        Assert.True(result.Tables["Points"].Select().All(r => r.IsNull("SEEN")));
        // Each point of the multipoint row is expected as its own part row, "1 of 2" and "2 of 2",
        // with DEPTH 30 copied to both.
        Assert.Equal(new[] { "8..8 1 of 2 30", "9..9 2 of 2 30" }, result.Tables["Wells"].Select().Select(r => Range(r) + " " + r["Shape_Part"] + " " + r["DEPTH"]));
    }

    [Fact]
    public void TakesTheFirstFeatureDatasetWhenTheRootHoldsNoFeatureClass()
    {
        // "Empty" sorts before "Set" but holds no feature class, and "Zet" sorts after "Set". Only
        // Set's class is expected, named by its dataset path without the leading backslash.
        Directory.CreateDirectory(Path.Combine(dir, "test.gdb", "Empty"));
        FeatureClass(Path.Combine("test.gdb", "Set"), "Trees", "Point", false, "NAME:String", "1|1 2|Oak");
        FeatureClass(Path.Combine("test.gdb", "Zet"), "Other", "Point", false, "NAME:String", "1|3 4|Ash");

        DataSet result = Export();

        Assert.Equal(new[] { "Set\\Trees" }, result.Tables["_ALLPRJ_"].Select().Select(r => (string)r["TblNam"]));
        Assert.Equal("Oak", result.Tables["Set\\Trees"].Rows[0]["NAME"]);
    }

    [Fact]
    public void OneArgumentEndsQuietly()
    {
        // Created only so that Dispose can delete it. The tool is expected to exit with 0 when
        // given a single argument.
        Directory.CreateDirectory(dir);
        Assert.Equal(0, Run(dir));
    }
}
