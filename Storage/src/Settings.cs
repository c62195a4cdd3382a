/*
 * Defines the setting structures and enums that a chart display is driven by: appearance,
 * selection of channels, parameters and events, per-channel and per-parameter metadata, plot line
 * styling and analyser options. DataGraphChanParPlotSettingStructure bundles the data, graph and
 * channel/parameter/plot settings together with calibration factors. The small interfaces let a
 * component expose or receive one of these bundles as a property. Because all of them are structs,
 * a getter hands out a copy.
 */
using System;
using NationalInstruments.UI;
using System.Collections;
using System.Drawing;


namespace Storage
{
    #region Graph settings
    /// <summary>
    /// Display Legend status
    /// </summary>
    public enum LegendStatus
    {
        /// <summary>
        /// None is 0, so default(LegendStatus) hides the legend.
        /// </summary>
        None, Top, TopLeft, Left, BottomLeft, Bottom, BottomRight, Right, TopRight, 
    }

    /// <summary>
    /// Locates Enevt Annotation position
    /// </summary>
    public enum AnnotationLocation
    {
        OnTheTop, OnThePlot
    }

    /// <summary>
    /// What String to be shown.
    /// </summary>
    public enum DevEvStrig
    {
        /// <summary>
        /// Starts at 1 so that 0 can serve as the "not set" marker in DeviceEvent. The lower-cased
        /// member names are the texts that getDevEvStrig recognises.
        /// </summary>
        Volume = 1,
        Samplename,
        VolumeAndConcentration,
        Flowrate,
        Concentration,
        Everything,
        Printing,
        AnalyserInfo,
        BiaCorePrefix,
        SampleTime,
        RealTime
    }

    /// <summary>
    /// Settings of Displaying Graph
    /// </summary>
    [Serializable]
    public struct GraphSettingStructure
    {
        /// <summary>
        /// Sets the color of Display Area
        /// </summary>
        public Color PlotAreaColor;
        /// <summary>
        /// In number of chart screens between autoscaling
        /// </summary>
        public int AutoscaleInterval;
        /// <summary>
        /// True, if autoscaling
        /// </summary>
        public bool AutoscaleEnabled;
        /// <summary>
        /// Crosshair mode and colour types come from the NI Measurement Studio cursor and
        /// System.Drawing.
        /// </summary>
        public CursorCrosshairMode HorizontalCrosshairMode;
        public int HorizontalCrosshairLength;
        public CursorCrosshairMode VerticalCrosshairMode;
        public int VerticalCrosshairLength;
        public Color CursorColor;
        public bool CursorVisible;
        public LegendStatus LegendStat;
        public AnnotationLocation AnnotationLoc;
    }
    #endregion
    #region Data & Plot settings
	/// <summary>
    /// Settings of Data selection
    /// </summary>
    [Serializable]
    public struct DataSettingStructure
    {
        /// <summary>
        /// Untyped ArrayLists. The element type is decided by whoever fills them.
        /// </summary>
        public ArrayList selChannels;
		public ArrayList selParams;
		public ArrayList selEvents;
        public int IndexStart;
        public int IndexEnd;
        public bool IsRawData;
        public bool IsRefSubstract;
    }

    /// <summary>
    /// Settings of a Channel
    /// </summary>
    [Serializable]
    public struct ChannelSettingStructure
    {
        public int ChanID;
        public string ChanName;
        public Object Note;
        public Color ChanColor;
        public int CtrlChannel;
        public bool IsVirtual;
        public bool IsControl;
    }

    /// <summary>
    /// Virtual channel built from two channels
    /// </summary>
    [Serializable]
    public struct ChannelVirtualStructure
    {
        public int Ch1;
        public int Ch2;
        public int OperationCode;
    }

    /// <summary>
    /// Arithmetic operation on plots
    /// </summary>
    public enum ArithmeticOperation
    {
        /// <summary>
        /// None is -1, so AddValue is 0 and is what default(ArithmeticOperation) gives, not None.
        /// </summary>
        None = -1,
        AddValue,
        AddPlot,
        SubstractValue,
        SubstractPlot,
        MultiplyValue,
        DivideValue
    }

    /// <summary>
    /// Settings of a Parameter
    /// </summary>
    [Serializable]
    public struct ParameterSettingStructure
    {
        public int ParID;
        public string ParName;
        public string ParUnit;
        public string Note;
    }

    /// <summary>
    /// Settings of a Plot line
    /// </summary>
    [Serializable]
    public struct PlotSettingStructure
    {
        public int ParID;
        public int ChanID;
        public Color LineColor;
        public float LineWidth;
        /// <summary>
        /// Excluded from serialization, so after deserializing a PlotSettingStructure this field
        /// holds its default value and must be set again before drawing.
        /// </summary>
        [NonSerialized]
        public LineStyle LineStyle;
    }

    /// <summary>
    /// Settings of Channels, Parameters and Plots
    /// </summary>
    [Serializable]
    public struct ChanParPlotSettingStructure
    {
        public ChannelSettingStructure[] ChannelSettingCriteria;
        public ParameterSettingStructure[] ParameterSettingCriteria;
        public PlotSettingStructure[][] PlotSettingCriteria;
    }

    /// <summary>
    /// Settings of Data, Graph, Channels, Parameters and Plots together
    /// </summary>
    [Serializable]
    public struct DataGraphChanParPlotSettingStructure
    {
        public DataSettingStructure DataSettingCriteria;
        public GraphSettingStructure GraphSettingCriteria;
        public ChanParPlotSettingStructure ChanParPlotSettingCriteria;
        /// <summary>
        /// Jagged array, also reachable on its own through ICalibSettings.
        /// </summary>
        public double[][] CalibFactors;
    }
    #endregion
    #region Analyser settings
    /// <summary>
    /// Settings of the Analyser
    /// </summary>
    [Serializable]
    public struct AnalyserSettingStructure
    {
        public int ParticularParameter;
        public bool ShowAllChannels;
        public string[] ChanNames;
        public bool[] ChanFilter;
        public bool ChanFilterIsActive;
        public bool HideCycles;
    }
    #endregion
    #region Setting interfaces
    /// <summary>
    /// Each of these interfaces passes a struct by value. Changing a copy read from the getter has
    /// no effect until it is assigned back through the setter.
    /// </summary>
    public interface IAnalyserSettings
    {
        AnalyserSettingStructure AnalyserSettingCriteria { get; set; }
    }

    public interface IAssay
    {
        /// <summary>
        /// Write-only: the implementer receives the Stor but cannot hand it out through this
        /// interface.
        /// </summary>
        Stor Assay { set; }
    }

    public interface ICalibSettings
    {
        double[][] CalibFactors { get; set; }
    }

    public interface IChanParPlotSetting
    {
        ChanParPlotSettingStructure ChanParPlotSettingCriteria { get; set; }
    }

    public interface IDataGraphChanParPlotSetting
    {
        DataGraphChanParPlotSettingStructure DataGraphChanParPlotSettingCriteria { get; set; }
    }

    public interface IDataSetting
    {
        DataSettingStructure DataSettingCriteria { get; set; }
    }

    public interface IGraphSetting
    {
        GraphSettingStructure GraphSettingCriteria { get; set; }
    }
    #endregion
}
