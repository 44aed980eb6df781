// Stand-in for the outside library Hec.Dss, written from its callers in RasMapperLib.
// No library that reads DSS files can be had here, so opening a DSS file throws a
// DssNotAvailableException that says so; nothing returns made-up records.
using System;
using System.Collections.Generic;

namespace Hec.Dss
{
    /// <summary>Thrown wherever a DSS file would be opened.</summary>
    public class DssNotAvailableException : NotSupportedException
    {
        public DssNotAvailableException(string filename)
            : base("DSS files can't be read in this build (no DSS library is available): " + filename)
        {
        }
    }

    public enum RecordType
    {
        RegularTimeSeries,
        IrregularTimeSeries,
        PairedData,
        Grid,
    }

    public enum DssDataType
    {
        INST_VAL,
        INST_CUM,
        PER_AVER,
        PER_CUM,
    }

    public class DssReader : IDisposable
    {
        public enum MethodID
        {
            None,
            MethodA,
            MESS_METHOD_GENERAL_ID,
            MESS_METHOD_GLOBAL_DSS_CONTROL_ID,
        }

        public enum LevelID
        {
            None,
            LevelE,
            MESS_LEVEL_GENERAL,
            LabelPartGrids,
        }

        private readonly string _filename;

        /// <summary>
        /// Construction always throws DssNotAvailableException here, so no instance is ever
        /// returned and none of the methods below run. The Hec.Dss reader opens the named DSS file
        /// instead.
        /// </summary>
        public DssReader(string filename, MethodID method, LevelID level)
        {
            _filename = filename;
            throw new DssNotAvailableException(filename);
        }

        public int GetDSSFileVersion() => throw new DssNotAvailableException(_filename);

        public DssCatalog GetCatalog(bool includeRecordType = false)
        {
            throw new DssNotAvailableException(_filename);
        }

        public bool PathExists(DssPath path, DateTime startDate, DateTime endDate)
        {
            throw new DssNotAvailableException(_filename);
        }

        public TimeSeries GetTimeSeries(DssPath path, DateTime startDate, DateTime endDate,
            TimeWindow.TimeWindowBehavior behavior = 0, TimeWindow.ConsecutiveValueCompression compression = 0)
        {
            throw new DssNotAvailableException(_filename);
        }

        public PairedData GetPairedData(string pathname)
        {
            throw new DssNotAvailableException(_filename);
        }

        public Grid GetGrid(string pathname, bool retrieveData)
        {
            throw new DssNotAvailableException(_filename);
        }

        public void Dispose()
        {
        }
    }

    public class TimeWindow
    {
        public enum TimeWindowBehavior { }

        public enum ConsecutiveValueCompression { }
    }

    public class TimeSeries
    {
        public DateTime[] Times { get; set; }
        public double[] Values { get; set; }
        public string Units { get; set; }
        public string DataType { get; set; }
    }

    public class PairedData
    {
        public double[] Ordinates { get; set; }
        public List<double[]> Values { get; set; }
        public string UnitsIndependent { get; set; }
        public string TypeIndependent { get; set; }
        public string UnitsDependent { get; set; }
        public string TypeDependent { get; set; }
    }

    public class Grid
    {
        public DssDataType DataType { get; set; }
        public string DataUnits { get; set; }
        public string SRSDefinition { get; set; }
        public int NumberOfCellsX { get; set; }
        public int NumberOfCellsY { get; set; }
        public int LowerLeftCellX { get; set; }
        public int LowerLeftCellY { get; set; }
        public float CellSize { get; set; }
        public float[] Data { get; set; }
    }
}
