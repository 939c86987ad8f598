using System;
using System.Collections.Generic;
using System.IO;
using System.Data;
using System.Xml;
using Esri.FileGDB;

/// <summary>
/// This program reads a FileGDB and exports its point, polyline, polygon and multipoint feature
/// classes to an XML dataset with a schema file.
/// 
/// Usage: FileGDBIMP &lt;FileGDB path&gt; &lt;output name&gt;
/// </summary>
class FileGDBIMP
{
    /// <summary>
    /// Pairs a multipoint's XY with its Z value, because the multipoint buffer keeps them in
    /// separate arrays.
    /// </summary>
    private struct Point3d { public double X; public double Y; public double Z; }

    /// <summary>
    /// Expects args[0] as the geodatabase path and args[1] as the output base name; with fewer than
    /// two arguments nothing is read or written and the process still exits with code 0.
    /// </summary>
    static void Main(string[] args)
    {
        // Make sure that command line arguments were passed into the program.
        if (args.Length > 1)
        {
            DateTime StartTime = DateTime.Now;
            Console.Write("DS> Extracting Content ... ");

            string FileGDBPath = args[0];
            string TableScheme = args[1];

            // Open geodatabase
            Geodatabase GeoDat = Geodatabase.Open(FileGDBPath);
           
            // Identify the feature classes stored at the root of the geodatabase, or else within
            // the first feature dataset that holds any.
            string[] FeatureClasses = GeoDat.GetChildDatasets("\\", "Feature Class");

            // Fallback search: lists the root's child datasets without a type filter and takes the
            // feature classes of the first one that has any, so classes in later datasets are not
            // exported.
            if (FeatureClasses.Length == 0)
            {
                string[] FeatureDatasets = GeoDat.GetChildDatasets("\\", "");

                for (int i = 0; i <= FeatureDatasets.Length - 1; i++)
                {
                    FeatureClasses = GeoDat.GetChildDatasets(FeatureDatasets[i], "Feature Class");
                    if (FeatureClasses.Length > 0) break;
                }
            }

            // Convert the string arrary to a list for easy of use.
            List<string> FeatureClassList = new List<string>(FeatureClasses);

            // Build output datasets
            if (FeatureClassList.Count > 0)
            {
                // The dataset name is the geodatabase's file name without extension, e.g.
                // C:\data\Site.gdb gives Site, and it becomes the root element of the written XML.
                DataSet GeoDB = new DataSet();
                GeoDB.DataSetName = Path.GetFileNameWithoutExtension(FileGDBPath);

                // Table that lists all feature classes included in the dataset
                DataTable FeatureDataTableTable = GeoDB.Tables.Add();
                // One row per exported class: its name, extent, output shape type, row count and
                // the WKID read from its definition.
                FeatureDataTableTable.TableName = "_ALLPRJ_";
                FeatureDataTableTable.Columns.Add("TblNam", typeof(string));
                FeatureDataTableTable.Columns.Add("EasMin", typeof(double));
                FeatureDataTableTable.Columns.Add("EasMax", typeof(double));
                FeatureDataTableTable.Columns.Add("NorMin", typeof(double));
                FeatureDataTableTable.Columns.Add("NorMax", typeof(double));
                FeatureDataTableTable.Columns.Add("ElvMin", typeof(double));
                FeatureDataTableTable.Columns.Add("ElvMax", typeof(double));
                FeatureDataTableTable.Columns.Add("ShpTyp", typeof(string));
                FeatureDataTableTable.Columns.Add("RowCnt", typeof(int));
                FeatureDataTableTable.Columns.Add("EpsCod", typeof(int));

                // Table that holds the vertices of all shapes
                DataTable VertexDataTable = GeoDB.Tables.Add();
                VertexDataTable.TableName = "_ALLPTS_";
                VertexDataTable.Columns.Add("I", typeof(int));
                VertexDataTable.Columns.Add("X", typeof(double));
                VertexDataTable.Columns.Add("Y", typeof(double));
                VertexDataTable.Columns.Add("Z", typeof(double));
                
                // Cycle through all the feature classes
                foreach (string FeatureClass in FeatureClassList)
                {
                    // Opened by the full path returned from GetChildDatasets and closed at the end
                    // of each iteration, whether or not it was exported.
                    Table FeatureTable = GeoDat.OpenTable(FeatureClass);
                    string Type = "";

                    // Read table information
                    XmlDocument XMLDefinition = new XmlDocument();
                    // The table definition is XML; ShapeType is read as a direct child of the
                    // root, while the first WKID element is taken from anywhere in the document.
                    XMLDefinition.LoadXml(FeatureTable.Definition);
                    XMLDefinition.Normalize();
                    XmlElement Root = XMLDefinition.DocumentElement;

                    XmlElement ShapeType = (XmlElement)Root.SelectSingleNode("ShapeType");
                    XmlElement SpRef = (XmlElement)Root.GetElementsByTagName("WKID")[0];
                    int EPSGCode = Convert.ToInt32(SpRef.InnerText);

                    // Multipoint classes are reported as Point in ShpTyp; any other shape type
                    // leaves Type empty and the class is skipped entirely.
                    switch (ShapeType.InnerText)
                    {
                        case "esriGeometryPoint":
                            Type = "Point";
                            break;
                        case "esriGeometryPolyline":
                            Type = "Polyline";
                            break;
                        case "esriGeometryPolygon":
                            Type = "Polygon";
                            break;
                        case "esriGeometryMultipoint":
                            Type = "Point";
                            break;
                    }

                    if (Type != "")
                    {
                        // Empty classes get neither a summary row nor an attribute table.
                        if (FeatureTable.RowCount > 0)
                        {
                            // Largest number of parts, or of multipoint points, seen in this
                            // class; if it is still 1 after all rows, the Shape_Part column is
                            // dropped.
                            int SPon = 1;

                            // Get table extent
                            double TableExtentEastingMin = FeatureTable.Extent.xMin;
                            double TableExtentEastingMax = FeatureTable.Extent.xMax;
                            double TableExtentNorthingMin = FeatureTable.Extent.yMin;
                            double TableExtentNorthingMax = FeatureTable.Extent.yMax;
                            double TableExtentZedMin = FeatureTable.Extent.zMin;
                            double TableExtentZedMax = FeatureTable.Extent.zMax;

                            // Create table that lists all features included in dataset
                            DataRow dtRow = FeatureDataTableTable.Rows.Add();
                            // Substring(1) drops the first character of the dataset path, e.g.
                            // \Roads becomes Roads; the same name is used for the attribute table
                            // below.
                            dtRow["TblNam"] = FeatureClass.Substring(1);
                            dtRow["RowCnt"] = FeatureTable.RowCount;
                            dtRow["ShpTyp"] = Type;
                            dtRow["EpsCod"] = EPSGCode;
                            dtRow["EasMin"] = TableExtentEastingMin;
                            dtRow["EasMax"] = TableExtentEastingMax;
                            dtRow["NorMin"] = TableExtentNorthingMin;
                            dtRow["NorMax"] = TableExtentNorthingMax;
                            dtRow["ElvMin"] = TableExtentZedMin;
                            dtRow["ElvMax"] = TableExtentZedMax;

                            // Create a shape dataset that will hold the attribute shape table.                                
                            DataTable ShapeDataTable = GeoDB.Tables.Add();
                            ShapeDataTable.TableName = FeatureClass.Substring(1);

                            // Create columns to hold the range of vertices belonging to each shape
                            ShapeDataTable.Columns.Add("_CRDBEG_", typeof(int));
                            ShapeDataTable.Columns.Add("_CRDEND_", typeof(int));

                            FieldInfo Fields = FeatureTable.FieldInformation;

                            // Create columns within the new table
                            for (int i = 0; i <= Fields.Count - 1; i++)
                            {
                                string Name = Fields.GetFieldName(i);
                                int Length = Fields.GetFieldLength(i);
                                FieldType Type2 = Fields.GetFieldType(i);

                                // Blob and raster fields, and any type not listed such as the
                                // geometry field, get no column, so CopyDataFields never reads
                                // them.
                                switch (Type2)
                                {
                                    case FieldType.fieldTypeBlob:
                                        break;
                                    case FieldType.fieldTypeDate:
                                        // Date fields get a date column, and CopyDataFields has
                                        // no case for reading a date, so these cells are left
                                        // unset.
                                        ShapeDataTable.Columns.Add(Name, typeof(DateTime));
                                        break;
                                    case FieldType.fieldTypeDouble:
                                        ShapeDataTable.Columns.Add(Name, typeof(double));
                                        break;
                                    case FieldType.fieldTypeGUID:
                                        DataColumn GUID = ShapeDataTable.Columns.Add(Name, typeof(string));
                                        // The default value marks this string column as a GUID so
                                        // CopyDataFields can tell it apart from ordinary string
                                        // columns of the same type.
                                        GUID.DefaultValue = "GUID";
                                        break;
                                    case FieldType.fieldTypeInteger:
                                        ShapeDataTable.Columns.Add(Name, typeof(int));
                                        break;
                                    case FieldType.fieldTypeOID:
                                        // CopyDataFields fills every long column from GetOID
                                        // rather than by field name.
                                        ShapeDataTable.Columns.Add(Name, typeof(long));
                                        break;
                                    case FieldType.fieldTypeSingle:
                                        ShapeDataTable.Columns.Add(Name, typeof(float));
                                        break;
                                    case FieldType.fieldTypeSmallInteger:
                                        ShapeDataTable.Columns.Add(Name, typeof(short));
                                        break;
                                    case FieldType.fieldTypeString:
                                        ShapeDataTable.Columns.Add(Name, typeof(string));
                                        break;
                                    case FieldType.fieldTypeRaster:
                                        break;
                                }
                            }

                            // Create data column to hold Shape part for Polyline and Polygons
                            ShapeDataTable.Columns.Add("Shape_Part", typeof(string));

                            // Cycle through all rows in the dataset and retrieve coordinates and data information                                        
                            foreach (Row GeoRow in FeatureTable.Search("*", "", RowInstance.Recycle))
                            {
                                ShapeBuffer SB = GeoRow.GetGeometry();
                                // The first two bytes of the raw shape buffer give the type code
                                // that selects the branch below; codes not listed, and the empty
                                // cases at the end, add no rows for that feature.
                                int ShapeTypeCode = BitConverter.ToInt16(SB.shapeBuffer, 0);

                                switch (ShapeTypeCode)
                                {
                                    // Point
                                    case 1:
                                        DataRow Row1 = ShapeDataTable.Rows.Add();
                                        PointShapeBuffer PS1 = (PointShapeBuffer)GeoRow.GetGeometry();
                                        Point Coords1 = PS1.point;
                                        // The point's single vertex will land at row Rows.Count +
                                        // 1, so begin and end hold the same index.
                                        int BeginRow1 = VertexDataTable.Rows.Count + 1;
                                        Row1["_CRDBEG_"] = BeginRow1;
                                        Row1["_CRDEND_"] = BeginRow1;
                                        Row1["Shape_Part"] = "All";

                                        DataRow VertexRow1 = VertexDataTable.Rows.Add();
                                        VertexRow1["I"] = BeginRow1;
                                        VertexRow1["X"] = Coords1.x;
                                        VertexRow1["Y"] = Coords1.y;
                                        // Z is written as 0 for points, polylines and polygons;
                                        // only multipoints carry real Z values.
                                        VertexRow1["Z"] = 0.0;

                                        CopyDataFields(GeoRow, Row1);
                                        break;

                                    // Polyline
                                    case 3:
                                        MultiPartShapeBuffer MPS3 = (MultiPartShapeBuffer)GeoRow.GetGeometry();
                                        List<Point> Points3 = new List<Point>(MPS3.Points);
                                        List<int> Parts3 = new List<int>(MPS3.Parts);
                                        // Parts holds the start index of each part in Points;
                                        // appending the total count as an end marker makes part k
                                        // span Parts[k] to Parts[k+1]-1. Example: Parts {0,4} with
                                        // 7 points gives {0,4,7}, so part 1 is points 0-3 and part
                                        // 2 is points 4-6.
                                        Parts3.Add(Points3.Count); // add the last point

                                        SPon = Math.Max(SPon, MPS3.Parts.Length);

                                        // Cycle through all the parts
                                        for (int Part3 = 0; Part3 <= Parts3.Count - 2; Part3++)
                                        {
                                            // Each part becomes its own attribute row carrying a
                                            // copy of the feature's fields. Continuing the example
                                            // with 10 vertices already stored, part 1 gets range
                                            // 11-14 and part 2 gets 15-17, labelled 1 of 2 and 2
                                            // of 2.
                                            DataRow VertexDataPartRow3 = ShapeDataTable.Rows.Add();

                                            int Begin3 = Parts3[Part3];
                                            int End3 = Parts3[Part3 + 1] - 1;

                                            VertexDataPartRow3["_CRDBEG_"] = VertexDataTable.Rows.Count + 1;

                                            for (int j = Begin3; j <= End3; j++)
                                            {
                                                DataRow VertexRow3 = VertexDataTable.Rows.Add();

                                                // Read after Add, so Rows.Count is this vertex's
                                                // 1-based position.
                                                VertexRow3["I"] = VertexDataTable.Rows.Count;
                                                VertexRow3["X"] = Points3[j].x;
                                                VertexRow3["Y"] = Points3[j].y;
                                                VertexRow3["Z"] = 0.0;
                                            }

                                            // Rows.Count now equals the last vertex written for
                                            // this part, closing the inclusive range.
                                            VertexDataPartRow3["_CRDEND_"] = VertexDataTable.Rows.Count;
                                            VertexDataPartRow3["Shape_Part"] = Part3 + 1 + " of " + (Parts3.Count - 1);

                                            CopyDataFields(GeoRow, VertexDataPartRow3);
                                        }
                                        break;

                                    // Polygon
                                    case 5:
                                        MultiPartShapeBuffer MPS5 = (MultiPartShapeBuffer)GeoRow.GetGeometry();
                                        List<Point> Points5 = new List<Point>(MPS5.Points);
                                        List<int> Parts5 = new List<int>(MPS5.Parts);
                                        // Polygons use the same part layout as polylines, so each
                                        // part becomes a separate row with its own vertex range.
                                        Parts5.Add(Points5.Count); // add the last point

                                        SPon = Math.Max(SPon, MPS5.Parts.Length);

                                        // Cycle through all the parts
                                        for (int Part = 0; Part <= Parts5.Count - 2; Part++)
                                        {
                                            DataRow VertexDataPartRow5 = ShapeDataTable.Rows.Add();

                                            int Begin5 = Parts5[Part];
                                            int End5 = Parts5[Part + 1] - 1;

                                            VertexDataPartRow5["_CRDBEG_"] = VertexDataTable.Rows.Count + 1;

                                            for (int j = Begin5; j <= End5; j++)
                                            {
                                                DataRow VertexRow5 = VertexDataTable.Rows.Add();

                                                VertexRow5["I"] = VertexDataTable.Rows.Count;
                                                VertexRow5["X"] = Points5[j].x;
                                                VertexRow5["Y"] = Points5[j].y;
                                                VertexRow5["Z"] = 0.0;
                                            }
                                            VertexDataPartRow5["_CRDEND_"] = VertexDataTable.Rows.Count;
                                            VertexDataPartRow5["Shape_Part"] = Part + 1 + " of " + (Parts5.Count - 1);

                                            CopyDataFields(GeoRow, VertexDataPartRow5);
                                        }
                                        break;

                                    // Multipoint
                                    case 20:
                                        MultiPointShapeBuffer MPS20 = (MultiPointShapeBuffer)GeoRow.GetGeometry();
                                        int NumPoints = MPS20.NumPoints;
                                        Point[] Points = MPS20.Points;
                                        double[] Zedz = MPS20.Zs;
                                        List<Point3d> Points3DList = new List<Point3d>(NumPoints);

                                        // The coordinates raw data are divided into two
                                        // parts: Points[g].X & Points[g].Y, and Zedz[g].
                                        for (int g = 0; g <= NumPoints - 1; g++)
                                        {
                                            Point3d COORD = new Point3d();
                                            COORD.X = Points[g].x;
                                            COORD.Y = Points[g].y;
                                            COORD.Z = Zedz[g];

                                            Points3DList.Add(COORD);
                                        }
                                        int part20 = 1;

                                        // For multipoints SPon counts points, so a class whose
                                        // multipoints each hold one point loses its Shape_Part
                                        // column.
                                        SPon = Math.Max(SPon, Points3DList.Count);

                                        foreach (Point3d PT in Points3DList)
                                        {
                                            // Each point becomes its own attribute row with a
                                            // one-vertex range and a label such as 2 of 5.
                                            DataRow ShapeRow20 = ShapeDataTable.Rows.Add();
                                            ShapeRow20["_CRDBEG_"] = VertexDataTable.Rows.Count + 1;

                                            DataRow VertexRow20 = VertexDataTable.Rows.Add();
                                            VertexRow20["I"] = VertexDataTable.Rows.Count;
                                            VertexRow20["X"] = PT.X;
                                            VertexRow20["Y"] = PT.Y;
                                            VertexRow20["Z"] = PT.Z;

                                            ShapeRow20["_CRDEND_"] = VertexDataTable.Rows.Count;
                                            ShapeRow20["Shape_Part"] = part20 + " of " + Points3DList.Count;

                                            CopyDataFields(GeoRow, ShapeRow20);
                                            part20++;
                                        }
                                        break;

                                    case 0x00000036:
                                        break;

                                    case 2:
                                        break;

                                    case 4:
                                        break;
                                }
                            }

                            // Point features never raise SPon, so in a point class the Shape_Part
                            // column, with its All values, is dropped.
                            if (SPon == 1) { ShapeDataTable.Columns.Remove("Shape_Part"); }
                        }
                    }

                    FeatureTable.Close();
                }
                
                // Both files share the output base name, e.g. out gives out.xsd and out.xml,
                // resolved against the current directory when the name has no path.
                string XSD = TableScheme + ".xsd";
                string XML = TableScheme + ".xml";

                GeoDB.WriteXmlSchema(XSD);
                // WriteXml with no mode writes only the data, so the schema is written separately.
                GeoDB.WriteXml(XML);
            }

            // Close Geodatabase
            GeoDat.Close();

            // Prints the elapsed time in seconds, to four decimals, after the progress message.
            Console.Write(DateTime.Now.Subtract(StartTime).TotalSeconds.ToString("0.0000 Seconds"));
        }
        // Exit code is 0 on every path that reaches this line.
        Environment.Exit(0);
    }

    /// <summary>
    /// Fills the attribute cells of DatRow from GeoRow by matching each column name to a field and
    /// choosing the reader from the column's .NET type. It therefore depends on the column types
    /// Main chose for each field type.
    /// </summary>
    static void  CopyDataFields(Row GeoRow, DataRow DatRow)
    {
        foreach (DataColumn COL in DatRow.Table.Columns)
        {
            // Skips _CRDBEG_ and _CRDEND_; any geodatabase field whose name starts or ends with an
            // underscore is skipped as well and left empty.
            if (!COL.ColumnName.StartsWith("_") && !COL.ColumnName.EndsWith("_"))
            {
                // Ignore field "Shape_Part" - it does not exist in the GeoRow
                if (!COL.ColumnName.Equals("Shape_Part"))
                {
                    // DateTime columns have no case here, so their cells stay empty.
                    switch (COL.DataType.ToString())
                    {
                        case "System.Double":
                            DatRow[COL.ColumnName] = GeoRow.GetDouble(COL.ColumnName);
                            break;
                        case "System.Int16":
                            DatRow[COL.ColumnName] = GeoRow.GetShort(COL.ColumnName);
                            break;
                        case "System.Int32":
                            DatRow[COL.ColumnName] = GeoRow.GetInteger(COL.ColumnName);
                            break;
                        case "System.Int64":
                            // Int64 columns are only created for the OID field, so the row's
                            // object ID is read instead of doing a named lookup.
                            DatRow[COL.ColumnName] = GeoRow.GetOID();
                            break;
                        case "System.Single":
                            DatRow[COL.ColumnName] = GeoRow.GetFloat(COL.ColumnName);
                            break;
                        case "System.String":
                            // Compares against the GUID marker that Main set as this column's
                            // default value.
                            if (COL.DefaultValue == "GUID")
                            {
                                DatRow[COL.ColumnName] = GeoRow.GetGUID(COL.ColumnName).ToString();
                            }
                            else
                            {
                                DatRow[COL.ColumnName] = GeoRow.GetString(COL.ColumnName);
                            }
                            break;
                    }
                }
            }
        }
    }
}
