// Stands in for ACadSharp.XData (ACadSharp is not served here): extended data (XDATA) of an object, by
// registered application, and its typed records.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using ACadSharp.Tables;

namespace ACadSharp.XData
{
    /// <summary>
    /// A record of extended data (one group code and value).
    /// </summary>
    public abstract class ExtendedDataRecord
    {
        /// <summary>The DXF group code of the record.</summary>
        public abstract int Code { get; }
    }

    /// <summary>A string (group 1000).</summary>
    public class ExtendedDataString : ExtendedDataRecord
    {
        public ExtendedDataString(string value)
        {
            Value = value;
        }
        public override int Code
        {
            get { return 1000; }
        }
        public string Value { get; set; }
    }

    /// <summary>A handle of another object (group 1005).</summary>
    public class ExtendedDataHandle : ExtendedDataRecord
    {
        public ExtendedDataHandle(ulong value)
        {
            Value = value;
        }
        public override int Code
        {
            get { return 1005; }
        }
        public ulong Value { get; set; }
    }

    /// <summary>A 16-bit integer (group 1070).</summary>
    public class ExtendedDataInteger16 : ExtendedDataRecord
    {
        public ExtendedDataInteger16(short value)
        {
            Value = value;
        }
        public override int Code
        {
            get { return 1070; }
        }
        public short Value { get; set; }
    }

    /// <summary>A 32-bit integer (group 1071).</summary>
    public class ExtendedDataInteger32 : ExtendedDataRecord
    {
        public ExtendedDataInteger32(int value)
        {
            Value = value;
        }
        public override int Code
        {
            get { return 1071; }
        }
        public int Value { get; set; }
    }

    /// <summary>A control string "{" or "}" (group 1002).</summary>
    public class ExtendedDataControlString : ExtendedDataRecord
    {
        public ExtendedDataControlString(bool closing)
        {
            IsClosing = closing;
        }
        public override int Code
        {
            get { return 1002; }
        }
        public bool IsClosing { get; set; }
    }

    /// <summary>A layer name (group 1003).</summary>
    public class ExtendedDataLayer : ExtendedDataRecord
    {
        public ExtendedDataLayer(string value)
        {
            Value = value;
        }
        public override int Code
        {
            get { return 1003; }
        }
        public string Value { get; set; }
    }

    /// <summary>Binary data (group 1004, hex in the file).</summary>
    public class ExtendedDataBinaryChunk : ExtendedDataRecord
    {
        public ExtendedDataBinaryChunk(byte[] value)
        {
            Value = value;
        }
        public override int Code
        {
            get { return 1004; }
        }
        public byte[] Value { get; set; }
    }

    /// <summary>A number: real (1040), distance (1041) or scale factor (1042).</summary>
    public class ExtendedDataReal : ExtendedDataRecord
    {
        private readonly int code;

        public ExtendedDataReal(double value)
            : this(1040, value)
        {
        }
        public ExtendedDataReal(int code, double value)
        {
            this.code = code;
            Value = value;
        }
        public override int Code
        {
            get { return code; }
        }
        public double Value { get; set; }
    }

    /// <summary>A point or vector: coordinate (1010), world position (1011), displacement (1012), direction (1013).</summary>
    public class ExtendedDataCoordinate : ExtendedDataRecord
    {
        private readonly int code;

        public ExtendedDataCoordinate(CSMath.XYZ value)
            : this(1010, value)
        {
        }
        public ExtendedDataCoordinate(int code, CSMath.XYZ value)
        {
            this.code = code;
            Value = value;
        }
        public override int Code
        {
            get { return code; }
        }
        public CSMath.XYZ Value { get; set; }
    }

    /// <summary>
    /// The extended data of one application: its records in order.
    /// </summary>
    public class ExtendedData
    {
        public ExtendedData()
        {
        }
        public ExtendedData(IEnumerable<ExtendedDataRecord> records)
        {
            Records.AddRange(records);
        }
        public List<ExtendedDataRecord> Records { get; } = new List<ExtendedDataRecord>();
    }

    /// <summary>
    /// The extended data of an object, by registered application (name compared case insensitively).
    /// </summary>
    public class ExtendedDataDictionary : IEnumerable<KeyValuePair<AppId, ExtendedData>>
    {
        private readonly List<KeyValuePair<AppId, ExtendedData>> entries = new List<KeyValuePair<AppId, ExtendedData>>();

        /// <summary>
        /// Adds the data of an application; the application must not have data yet.
        /// </summary>
        public void Add(AppId app, ExtendedData data)
        {
            if (TryGet(app.Name, out _)) throw new System.ArgumentException("Extended data of " + app.Name + " is already present.", nameof(app));
            entries.Add(new KeyValuePair<AppId, ExtendedData>(app, data));
        }
        /// <summary>
        /// The data of the application with the given name.
        /// </summary>
        public bool TryGet(string appName, out ExtendedData data)
        {
            foreach (KeyValuePair<AppId, ExtendedData> entry in entries)
            {
                if (string.Equals(entry.Key.Name, appName, System.StringComparison.OrdinalIgnoreCase))
                {
                    data = entry.Value;
                    return true;
                }
            }
            data = null;
            return false;
        }
        public IEnumerator<KeyValuePair<AppId, ExtendedData>> GetEnumerator()
        {
            return entries.GetEnumerator();
        }
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
