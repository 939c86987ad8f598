// Stand-in for the LASzip.Net library: the members the plug-in calls, reading and writing plain
// (uncompressed) LAS 1.0-1.4 files, point data formats 0-10 (coordinates, intensity, class, GPS time, RGB, NIR).
// LAZ compression is beyond it: a compressed file is refused on reading, and the writer writes plain LAS
// even where compression is asked for (the file keeps the name it is given).
using System;
using System.IO;
using System.Text;

namespace LASzip.Net
{
    public class laszip_header
    {
        public ushort file_source_ID, global_encoding, file_creation_day, file_creation_year, header_size, point_data_record_length;
        public byte version_major = 1, version_minor = 2, point_data_format;
        public string system_identifier = "", generating_software = "";
        public uint offset_to_point_data, number_of_variable_length_records, number_of_point_records;
        public uint[] number_of_points_by_return = new uint[5];
        public double x_scale_factor = 0.01, y_scale_factor = 0.01, z_scale_factor = 0.01;
        public double x_offset, y_offset, z_offset, max_x, min_x, max_y, min_y, max_z, min_z;
        public ulong extended_number_of_point_records;
    }

    /// <summary>
    /// Holds only coordinates, intensity, classification, GPS time and colour. The LASzip.Net point
    /// also carries return numbers, scan angle, user data, point source ID and more, and this stub
    /// neither reads nor writes them.
    /// </summary>
    public class laszip_point
    {
        public int X, Y, Z;
        public ushort intensity;
        public byte classification;
        public double gps_time;
        public ushort[] rgb = new ushort[4];
    }

    public class laszip
    {
        public laszip_header header = new laszip_header();
        public laszip_point point = new laszip_point();
        string error = "";
        BinaryReader reader;
        BinaryWriter writer;
        ulong count, read;
        double[] lo, hi;

        /// <summary>Resets header and point to their defaults; 0 on success.</summary>
        public int clean()
        {
            header = new laszip_header();
            point = new laszip_point();
            return 0;
        }

        public string get_error() => error;

        static int RecordLength(int fmt) => new[] { 20, 28, 26, 34, 57, 63, 30, 36, 38, 59, 67 }[fmt];
        static int RgbOffset(int fmt) => fmt == 2 ? 20 : fmt == 3 || fmt == 5 ? 28 : fmt >= 7 && fmt != 9 ? 30 : -1;
        static int Channels(int fmt) => fmt == 8 || fmt == 10 ? 4 : 3;
        static int GpsOffset(int fmt) => fmt >= 6 ? 22 : fmt == 1 || fmt >= 3 ? 20 : -1;

        public int open_reader(string file_name, ref bool is_compressed)
        {
            try
            {
                reader = new BinaryReader(File.OpenRead(file_name));
                var r = reader; var h = header = new laszip_header();
                if (Encoding.ASCII.GetString(r.ReadBytes(4)) != "LASF") return Fail("not a LAS file: " + file_name);
                h.file_source_ID = r.ReadUInt16(); h.global_encoding = r.ReadUInt16(); r.ReadBytes(16);
                h.version_major = r.ReadByte(); h.version_minor = r.ReadByte();
                h.system_identifier = Encoding.ASCII.GetString(r.ReadBytes(32)).TrimEnd('\0');
                h.generating_software = Encoding.ASCII.GetString(r.ReadBytes(32)).TrimEnd('\0');
                h.file_creation_day = r.ReadUInt16(); h.file_creation_year = r.ReadUInt16();
                h.header_size = r.ReadUInt16(); h.offset_to_point_data = r.ReadUInt32();
                h.number_of_variable_length_records = r.ReadUInt32();
                h.point_data_format = r.ReadByte(); h.point_data_record_length = r.ReadUInt16();
                h.number_of_point_records = r.ReadUInt32();
                for (int i = 0; i < 5; i++) h.number_of_points_by_return[i] = r.ReadUInt32();
                h.x_scale_factor = r.ReadDouble(); h.y_scale_factor = r.ReadDouble(); h.z_scale_factor = r.ReadDouble();
                h.x_offset = r.ReadDouble(); h.y_offset = r.ReadDouble(); h.z_offset = r.ReadDouble();
                h.max_x = r.ReadDouble(); h.min_x = r.ReadDouble(); h.max_y = r.ReadDouble();
                h.min_y = r.ReadDouble(); h.max_z = r.ReadDouble(); h.min_z = r.ReadDouble();
                if (h.version_minor >= 4 && h.header_size >= 375)
                {
                    r.ReadBytes(20);
                    h.extended_number_of_point_records = r.ReadUInt64();
                }
                is_compressed = (h.point_data_format & 0xC0) != 0;
                // LASzip.Net decompresses LAZ at this point, but this stub returns 1 for any file
                // whose point format byte has either of its top two bits set.
                if (is_compressed) return Fail("compressed LAZ is not supported by this stand-in: " + file_name);
                if (h.point_data_format > 10) return Fail("unknown point data format " + h.point_data_format);
                count = h.number_of_point_records != 0 ? h.number_of_point_records : h.extended_number_of_point_records;
                read = 0;
                r.BaseStream.Position = h.offset_to_point_data;
                return 0;
            }
            catch (Exception e) { return Fail(e.Message); }
        }

        public int read_point()
        {
            if (reader == null || read >= count) return Fail("no more points");
            int fmt = header.point_data_format;
            var b = reader.ReadBytes(header.point_data_record_length);
            if (b.Length < RecordLength(fmt)) return Fail("file ends early");
            point.X = BitConverter.ToInt32(b, 0); point.Y = BitConverter.ToInt32(b, 4); point.Z = BitConverter.ToInt32(b, 8);
            point.intensity = BitConverter.ToUInt16(b, 12);
            point.classification = fmt >= 6 ? b[16] : (byte)(b[15] & 0x1F);
            int g = GpsOffset(fmt), c = RgbOffset(fmt);
            point.gps_time = g < 0 ? 0 : BitConverter.ToDouble(b, g);
            for (int i = 0; i < Channels(fmt); i++) point.rgb[i] = c < 0 ? (ushort)0 : BitConverter.ToUInt16(b, c + 2 * i);
            read++;
            return 0;
        }

        public int get_coordinates(double[] coordinates)
        {
            coordinates[0] = point.X * header.x_scale_factor + header.x_offset;
            coordinates[1] = point.Y * header.y_scale_factor + header.y_offset;
            coordinates[2] = point.Z * header.z_scale_factor + header.z_offset;
            return 0;
        }

        public int set_coordinates(double[] coordinates)
        {
            point.X = (int)Math.Round((coordinates[0] - header.x_offset) / header.x_scale_factor);
            point.Y = (int)Math.Round((coordinates[1] - header.y_offset) / header.y_scale_factor);
            point.Z = (int)Math.Round((coordinates[2] - header.z_offset) / header.z_scale_factor);
            return 0;
        }

        public int close_reader()
        {
            reader?.Dispose(); reader = null;
            return 0;
        }

        /// <summary>Opens a plain LAS file for the header as set; compress is ignored (no LAZ).</summary>
        public int open_writer(string file_name, bool compress)
        {
            try
            {
                var h = header;
                if (h.point_data_format > 10) return Fail("unknown point data format " + h.point_data_format);
                if (h.version_major != 1 || h.version_minor > 4) { h.version_major = 1; h.version_minor = 2; }
                if (h.point_data_format >= 6 && h.version_minor < 4) h.version_minor = 4;
                h.header_size = (ushort)(h.version_minor >= 4 ? 375 : h.version_minor == 3 ? 235 : 227);
                h.offset_to_point_data = h.header_size;
                h.number_of_variable_length_records = 0;
                h.point_data_record_length = (ushort)RecordLength(h.point_data_format);
                writer = new BinaryWriter(File.Create(file_name));
                writer.Write(new byte[h.header_size]);
                count = 0; lo = new[] { double.MaxValue, double.MaxValue, double.MaxValue }; hi = new[] { double.MinValue, double.MinValue, double.MinValue };
                return 0;
            }
            catch (Exception e) { return Fail(e.Message); }
        }

        public int write_point()
        {
            if (writer == null) return Fail("writer not open");
            int fmt = header.point_data_format;
            var b = new byte[header.point_data_record_length];
            BitConverter.GetBytes(point.X).CopyTo(b, 0); BitConverter.GetBytes(point.Y).CopyTo(b, 4); BitConverter.GetBytes(point.Z).CopyTo(b, 8);
            BitConverter.GetBytes(point.intensity).CopyTo(b, 12);
            // Every point gets this fixed return byte whatever it held when read, because the
            // stub's point has no return fields. LASzip.Net writes the point's own return values
            // instead.
            if (fmt >= 6) { b[14] = 0x11; b[16] = point.classification; } else { b[14] = 0x09; b[15] = (byte)(point.classification & 0x1F); }
            int g = GpsOffset(fmt), c = RgbOffset(fmt);
            if (g >= 0) BitConverter.GetBytes(point.gps_time).CopyTo(b, g);
            for (int i = 0; c >= 0 && i < Channels(fmt); i++) BitConverter.GetBytes(point.rgb[i]).CopyTo(b, c + 2 * i);
            writer.Write(b);
            var xyz = new double[3];
            get_coordinates(xyz);
            for (int i = 0; i < 3; i++) { lo[i] = Math.Min(lo[i], xyz[i]); hi[i] = Math.Max(hi[i], xyz[i]); }
            count++;
            return 0;
        }

        /// <summary>Writes the header with the count and bounds of the points written, and closes the file.</summary>
        public int close_writer()
        {
            if (writer == null) return 0;
            var h = header; var w = writer;
            h.number_of_point_records = h.point_data_format < 6 && count <= uint.MaxValue ? (uint)count : 0;
            h.extended_number_of_point_records = count;
            h.number_of_points_by_return = new uint[] { h.number_of_point_records, 0, 0, 0, 0 };
            if (count > 0) { h.min_x = lo[0]; h.min_y = lo[1]; h.min_z = lo[2]; h.max_x = hi[0]; h.max_y = hi[1]; h.max_z = hi[2]; }
            if (h.file_creation_year == 0) { h.file_creation_year = (ushort)DateTime.Today.Year; h.file_creation_day = (ushort)DateTime.Today.DayOfYear; }
            w.Seek(0, SeekOrigin.Begin);
            w.Write(Encoding.ASCII.GetBytes("LASF")); w.Write(h.file_source_ID); w.Write(h.global_encoding); w.Write(new byte[16]);
            w.Write(h.version_major); w.Write(h.version_minor);
            w.Write(Fixed(h.system_identifier)); w.Write(Fixed(h.generating_software == "" ? "LASzip.Net stand-in" : h.generating_software));
            w.Write(h.file_creation_day); w.Write(h.file_creation_year); w.Write(h.header_size); w.Write(h.offset_to_point_data);
            w.Write(h.number_of_variable_length_records); w.Write(h.point_data_format); w.Write(h.point_data_record_length);
            w.Write(h.number_of_point_records);
            foreach (var n in h.number_of_points_by_return) w.Write(n);
            foreach (var v in new[] { h.x_scale_factor, h.y_scale_factor, h.z_scale_factor, h.x_offset, h.y_offset, h.z_offset,
                                      h.max_x, h.min_x, h.max_y, h.min_y, h.max_z, h.min_z }) w.Write(v);
            if (h.header_size >= 235) w.Write(0UL);
            if (h.header_size >= 375) { w.Write(0UL); w.Write(0U); w.Write(count); w.Write(count); w.Write(new byte[112]); }
            w.Dispose(); writer = null;
            return 0;
        }

        static byte[] Fixed(string s)
        {
            var b = new byte[32];
            Encoding.ASCII.GetBytes(s ?? "", 0, Math.Min(32, (s ?? "").Length), b, 0);
            return b;
        }

        int Fail(string message) { error = message; return 1; }
    }
}
