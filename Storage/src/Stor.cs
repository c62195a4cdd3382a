/*
 * Holds one assay in memory as a header (channel names, parameter settings, plot settings, device
 * events, metadata) and a flat sample block in which every channel-parameter pair owns an
 * ArrayList at index CP(channel, parameter), parameter 0 being time. Init, AddChannel, Load or
 * SetAssayData size these lists first; AddSample then appends rows. getScaledValue and
 * getScaledValues turn stored samples into baseline-corrected, calibrated and optionally
 * reference-subtracted values, caching whole series in CalcVals until validateCalcData(false)
 * marks them stale. Control assignments produce virtual channels holding one channel minus
 * another, rebuilt by RebuildFlagsCtrlRef, and device events drive the injection-based text
 * exports. SaveBinaryFile and Load write and read the whole state with BinaryFormatter and a
 * byte-sum checksum, falling back to two older layouts, while changes are reported through
 * eDataChanged.
 */
using System;
using System.Collections;
using System.Runtime.Serialization.Formatters.Binary;
using System.Diagnostics;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows.Forms;
using AppSettings;
using NationalInstruments.UI;
using Tools;
using System.Linq;
using System.ComponentModel;
using System.Drawing;

namespace Storage
{
    /// <summary>
    /// Keeps one assay at a time in the Header and Data fields below. The settings interfaces are
    /// served by properties that assemble their structures from those fields and split assigned
    /// structures back into them. A shared instance is available through Instance, while the public
    /// constructor allows further independent stores.
    /// </summary>
    public class Stor : IDataGraphChanParPlotSetting, IChanParPlotSetting, IDataSetting, IGraphSetting, ICalibSettings
    {
        #region Consts
        /// <summary>
        /// Copied into Header.Version by Init_space and again by SaveBinaryFile right before
        /// serializing, so every file written here carries this value; loaded files keep the
        /// version they were written with.
        /// </summary>
        public const String VERSION = "20090620";
        public const String EXTENSION = "sdf";
        /// <summary>
        /// Index of the time parameter: every channel stores its sample times as parameter 0, and
        /// this constant is what getTimeIndex, getScaledArray and ParTimes pass when they need
        /// times.
        /// </summary>
        private const int PARAMETER_TIMES = 0;
        /// <summary>
        /// Serialized next to the data in AssayAllDataSalt only while computing the checksum;
        /// changing it changes the bytes that are summed, so sums stored in existing files would be
        /// compared against a different value.
        /// </summary>
        private const String SALT = "<checksum-salt-placeholder>";
        private const long CHECK_START_POS = 0L; // Position for checking in file has to be longer then the firsts hashCode-string 
        #endregion
        #region Properties

        /// <summary>
        /// Aggregate of the four setting groups. The getter assembles a new structure on each read,
        /// and the setter routes each part through its own property setter, so their side effects
        /// (settings writes, cache invalidation, virtual-channel rebuild) all run. The attribute
        /// keeps the Windows Forms designer from serializing this runtime-only state.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public DataGraphChanParPlotSettingStructure DataGraphChanParPlotSettingCriteria
        {
            get
            {
                DataGraphChanParPlotSettingStructure dgsc = new DataGraphChanParPlotSettingStructure();
                dgsc.DataSettingCriteria = this.DataSettingCriteria;
                dgsc.GraphSettingCriteria = this.GraphSettingCriteria;
                dgsc.ChanParPlotSettingCriteria = this.ChanParPlotSettingCriteria;
                dgsc.CalibFactors = this.CalibFactors;
                return dgsc;
            }
            set
            {
                this.DataSettingCriteria = value.DataSettingCriteria;
                this.GraphSettingCriteria = value.GraphSettingCriteria;
                this.ChanParPlotSettingCriteria = value.ChanParPlotSettingCriteria;
                // Assigned after ChanParPlotSettingCriteria, whose channel part rebuilds the
                // virtual-channel flags, so the CalibFactors setter tests ChanIsVirtual against
                // the rebuilt layout.
                this.CalibFactors = value.CalibFactors;
            }
        }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public DataSettingStructure DataSettingCriteria
        {
            get { return this.dataSettingCriteria; }
            set
            {
                int inHascCode;
                // A value whose GetHashCode equals that of the last stored value is ignored, so
                // re-assigning an unchanged structure neither invalidates the cache nor rewrites
                // the event-filter setting.
                if ((inHascCode = value.GetHashCode()) == dataSettingCriteriaHash) return;
                dataSettingCriteriaHash = inHascCode;
                dataSettingCriteria = value;
                // Cached series in CalcVals were computed with the previous IsRawData and
                // IsRefSubstract flags, so all of them are marked stale and recomputed on the next
                // getScaledValues call.
                validateCalcData(false);
                // Persists the chosen event types so GetLastDatafilterEvents can restore them
                // during the next Init.
                this.SaveLastDatafilterEvents(value.selEvents);
            }
        }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public GraphSettingStructure GraphSettingCriteria
        {
            get { return this.graphSettingCriteria; }
            set
            {
                // Stored as given, then its crosshair and cursor fields are written to the graph
                // settings under the keys getGraphSetting reads back.
                this.graphSettingCriteria = value;
                this.SaveLastGraphSetting(value);
            }
        }

        /// <summary>
        /// Groups channel, parameter and plot settings; the getter builds fresh arrays from the
        /// header each time, so edits to the returned array elements have no effect until the
        /// structure is assigned back.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public ChanParPlotSettingStructure ChanParPlotSettingCriteria
        {
            get
            {
                ChanParPlotSettingStructure csc = new ChanParPlotSettingStructure();
                csc.ChannelSettingCriteria = this.ChannelSettingCriteria;
                csc.ParameterSettingCriteria = this.ParameterSettingCriteria;
                csc.PlotSettingCriteria = this.PlotSettingCriteria;
                return csc;
            }
            set
            {
                // Channel settings are applied first; their setter rebuilds reference, control and
                // virtual-channel data before the parameter and plot settings are written.
                this.ChannelSettingCriteria = value.ChannelSettingCriteria;
                this.ParameterSettingCriteria = value.ParameterSettingCriteria;
                this.PlotSettingCriteria = value.PlotSettingCriteria;
            }
        }
        /// <summary>
        /// Calibration factors per channel and parameter, backed by Data.MultiFactor at CP(channel,
        /// parameter), which getScaledValue multiplies into every non-raw value.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public double[][] CalibFactors
        {
            get
            {
                double[][] factors;
                int ch_realCount = 0;
                // Counts channels whose ChanIsVirtual flag is false; this count sizes the outer
                // array.
                for (int ch = 0; ch < ChanCount; ch++) if( ! (Boolean) Data.ChanIsVirtual[ch]) ch_realCount ++;          //== count of rerurn ch 
                factors = new double[ch_realCount][];
                // Positions 0 to that count minus one are visited and the ChanIsVirtual test uses
                // that same position, so a virtual channel inside this range leaves its slot null.
                for (int ch = 0; ch < factors.GetLength(0); ch++)
                    if ( ! (Boolean) Data.ChanIsVirtual[ch])
                    {
                    // One factor per parameter, time included; e.g. with ParCount 3, channel 1
                    // reads MultiFactor indexes 3, 4 and 5.
                    factors[ch] = new double[Head.ParCount];
                    for (int par = 0; par < factors[ch].GetLength(0); par++)
                    {
                        factors[ch][par] = (double)Data.MultiFactor[CP(ch, par)];
                    }
                }
                return factors;
            }
            set
            {
                // Each given factor goes into MultiFactor and into the settings under key
                // channel_<ch+1> parameter_<par>, the key Init reads at start-up; e.g. value[0][2]
                // is stored as channel_1 parameter_2. Positions of virtual channels are only
                // reported through Trace.TraceError.
                for (int ch = 0; ch < value.GetLength(0); ch++)
                {
                    for (int par = 0; par < value[ch].GetLength(0); par++)
                        if( !(Boolean) Data.ChanIsVirtual[ch])    
                        {
                            Data.MultiFactor[CP(ch, par)] = value[ch][par];
                            gSet.WStr("calibration factors", "channel_" + (ch + 1).ToString() + " parameter_" + par.ToString(), value[ch][par].ToString(AppSettings.gSet.CULTURE_Inf));
                        }
                        else
                            Trace.TraceError("Error /lak301/ in Storage.CalibSettingsCriteria - calibration of virtual channels is not possible.");
                }
            }
        }
        /// <summary>
        /// One entry per channel, virtual ones included, with ChanID equal to the channel's
        /// position, so the setter can write each entry back by that index.
        /// </summary>
        public ChannelSettingStructure[] ChannelSettingCriteria
        {
            get
            {

                ChannelSettingStructure[] csc = new ChannelSettingStructure[Head.ChanCount];
                for (int i = 0; i < Head.ChanCount; i++)
                {
                    csc[i].ChanID = i;
                    csc[i].ChanName = (String)Head.ChanNames[i];
                    csc[i].Note = (String)Head.ChanNotes[i];
                    csc[i].ChanColor = (Color)Head.ChanColors[i];
                    csc[i].CtrlChannel = (int)Data.ctrlChannelAssignment[i];
                    csc[i].IsVirtual = (bool) Data.ChanIsVirtual[i];
                    csc[i].IsControl = (bool)Data.ChanIsControl[i];
                }
                return csc;
            }
            set
            {
                // Entries marked virtual are skipped, so their names, notes, colors and control
                // assignments are not taken from the caller.
                foreach (ChannelSettingStructure cs in value) if ( ! cs.IsVirtual)
                    {
                        // A null or empty name keeps the existing name and logs an error, while a
                        // null note is stored as an empty string.
                        if ((Object)cs.ChanName != null && cs.ChanName != String.Empty) Head.ChanNames[cs.ChanID] = cs.ChanName;
                        else Trace.TraceError("Error /0983mjl/ in Storage : Invalid empty channel name in set-property");
                        if (cs.Note != null) Head.ChanNotes[cs.ChanID] = cs.Note;
                        else Head.ChanNotes[cs.ChanID] = String.Empty;

                        // An empty color is stored as Color.Empty; CheckPlotSetting treats such an
                        // entry as absent and picks a new color instead.
                        if (cs.ChanColor.IsEmpty == false) Head.ChanColors[cs.ChanID] = cs.ChanColor;
                        else Head.ChanColors[cs.ChanID] = Color.Empty; ;

                        // Storing the control channel and calling RebuildFlagsCtrlRef inside the
                        // loop rebuilds the flags and virtual channels once per non-virtual entry,
                        // so each assignment takes effect before the next entry is read.
                        Data.ctrlChannelAssignment[cs.ChanID] = cs.CtrlChannel;
                        RebuildFlagsCtrlRef();
                    }
            }
        }
        /// <summary>
        /// Parameter list in ParID order; entries are cast from Header.ParamCriteria, so the header
        /// must hold only ParameterSettingStructure values.
        /// </summary>
        private ParameterSettingStructure[] ParameterSettingCriteria
        {
            get
            {
                ParameterSettingStructure[] psc = new ParameterSettingStructure[Head.ParCount];
                for (int i = 0; i < Head.ParCount; i++)
                {
                    psc[i] = (ParameterSettingStructure)Head.ParamCriteria[i];
                }
                return psc;
            }
            set
            {
                // Writes index by index; the ArrayList indexer cannot append, so a value longer
                // than ParamCriteria throws ArgumentOutOfRangeException.
                for (int i = 0; i < value.Length; i++) Head.ParamCriteria[i] = value[i];
            }
        }
        /// <summary>
        /// Plot styles as [channel][parameter]; CheckPlotSetting only creates entries for
        /// parameters from 1 upward, so slot [ch][0] stays a default structure unless one was added
        /// through the setter.
        /// </summary>
        private PlotSettingStructure[][] PlotSettingCriteria
        {
            get
            {
                PlotSettingStructure[][] psc = new PlotSettingStructure[Head.ChanCount][];
                for (int ch = 0; ch < psc.GetLength(0); ch++)
                {
                    psc[ch] = new PlotSettingStructure[Head.ParCount];
                    for (int par = 0; par < psc[ch].GetLength(0); par++)
                    {
                        // Found by matching ChanID and ParID rather than by position, because
                        // CheckPlotSetting stores the entries in reverse channel and parameter
                        // order.
                        int indx = seekPlotSetting(ch, par);
                        if (indx >= 0) psc[ch][par] = (PlotSettingStructure)Head.PlotCriteria[indx];
                    }
                }
                return psc;
            }
            set
            {
                for (int ch = 0; ch < value.GetLength(0); ch++)
                {
                    for (int par = 0; par < value[ch].GetLength(0); par++)
                    {
                        int indx = seekPlotSetting(ch, par);
                        // Combinations without an entry are appended so a later seekPlotSetting
                        // finds them; existing entries are overwritten in place.
                        if (indx < 0) Head.PlotCriteria.Add(value[ch][par]);
                        else Head.PlotCriteria[indx] = value[ch][par];
                    }
                }
            }
        }
        #endregion
        
        #region Fields

        /// <summary>
        /// Pair of header and values that is saved and loaded; copying it copies the two structs,
        /// whose ArrayList fields still refer to the same lists as the store.
        /// </summary>
        [Serializable]
        public struct AssayAllData
        {
            public AssayHeader Header;
            public AssayValues Data;
        }
        /// <summary>
        /// What SaveBinaryFile serializes and what Load tries first; HashCode holds the decimal
        /// string getCheckSum computes for AllData.
        /// </summary>
        [Serializable]
        public struct AssayAllDataHash
        {
            public AssayAllData AllData;
            public String HashCode;
        }
        /// <summary>
        /// Built only in memory by getCheckSum, so the salt becomes part of the serialized bytes
        /// that are summed.
        /// </summary>
        [Serializable]
        public struct AssayAllDataSalt
        {
            public AssayAllData AllData;
            public String Salt;
        }
        /// <summary>
        /// Older flat file layout; Load reads it as its last fallback and copies these fields into
        /// Header and Data, after which CheckAssayData supplies the lists this layout lacks.
        /// </summary>
        [Serializable]
        public struct AssayData
        {
            public String Version;
            public DateTime DateTime;

            public Int32 ChanCount;
            public ArrayList ChanNames;
            public Int32 ParCount;
            public ArrayList ParNames;
            public ArrayList ParUnits;
            public ArrayList SampVals;

            public ArrayList DeviceEvents;

            public ArrayList BaseLine;
            public ArrayList MultiFactor;

            public ArrayList refChannelAssignment;
            public ArrayList ChanIsReference;
            public ArrayList RefIdxShift;
        }
        /// <summary>
        /// Per-channel lists (names, notes, tags, colors, detection spots) are indexed by channel
        /// number and must stay as long as ChanCount; AddChannel and RemoveChannel add and remove
        /// one entry in each.
        /// </summary>
        [Serializable]
        public struct AssayHeader
        {
            public String Version; // Identifikace pouzite verze programu
            public String Experiment; // Popis testovaneho experimentu
            public DateTime DateTime; // Datum a cas
            public Int32 ChanCount; // Pocet kanalu (ploch sensoru)
            public ArrayList ChanNames; // Jmena kanalu (ploch sensoru)
            public ArrayList ChanNotes;
            public ArrayList ChanTags;
            public ArrayList ChanColors;

            public Int32 ParCount; // Pocet pozorovanych velicin (napr. refrakcni index, teplota, tlak ... } 
            public ArrayList ParNames;  // Jmena velicin
            public ArrayList ParUnits;
            /// <summary>
            /// ParameterSettingStructure per parameter in ParID order, parameter 0 being time;
            /// ParNames and ParUnits above are used only to build this list for files that lack it.
            /// </summary>
            public ArrayList ParamCriteria;
            /// <summary>
            /// PlotSettingStructure entries, looked up by their ChanID and ParID through
            /// seekPlotSetting.
            /// </summary>
            public ArrayList PlotCriteria;

            /// <summary>
            /// DevEvStruct entries, re-sorted with SampTimeComparer by AddDevEvent, DelDeviceEvent,
            /// ShiftTime and CheckEvents.
            /// </summary>
            public ArrayList DeviceEvents;
            public MemoryStream LabBookStream;
            public String UserID;
            public String ComputerID;
            public Hashtable MetaInformation;

            public ArrayList ChanDetectionSpotID; //identifikace spotu veticznstky; eventualne pro dalsi informaci v budoucnu.  allok. size = ChanCount 
            public ArrayList ChanDetectionSpot; //cislo spotu veticznstky allok. size = ChanCount 
            public ArrayList KineticResults; //velicina allok. size = ChanCount 

        }
        /// <summary>
        /// Sample block: SampVals, BaseLine and MultiFactor are flat lists with one entry per
        /// channel and parameter at CP(channel, parameter); the remaining lists hold one entry per
        /// channel.
        /// </summary>
        [Serializable]
        public struct AssayValues
        {
            public ArrayList SampVals;
            /// <summary>
            /// Filled only in files of an older layout; Load moves it into Header.DeviceEvents when
            /// the header has none.
            /// </summary>
            public ArrayList DeviceEvents;

            public ArrayList BaseLine;
            public ArrayList MultiFactor;

            /// <summary>
            /// Assignments hold a channel index or -1 for none; RebuildFlagsCtrlRef derives the
            /// ChanIs flags from them by marking the channel that another channel names.
            /// </summary>
            public ArrayList refChannelAssignment;
            public ArrayList ctrlChannelAssignment;
            public ArrayList virtChannelAssignment;
            public ArrayList ChanIsReference;
            public ArrayList ChanIsControl;
            /// <summary>
            /// True for channels created by RebuildVirtualChannels as Ch1 minus Ch2; their values
            /// are recomputed from the two source channels rather than read from SampVals.
            /// </summary>
            public ArrayList ChanIsVirtual;
        }
        
        /// <summary>
        /// Current filter and display flags; the public property adds change detection, cache
        /// invalidation and settings writes, while code here also edits these lists directly.
        /// </summary>
        private DataSettingStructure dataSettingCriteria;
        /// <summary>
        /// GetHashCode of the last value assigned through DataSettingCriteria, compared by its
        /// setter to skip repeats.
        /// </summary>
        private int dataSettingCriteriaHash;
        private GraphSettingStructure graphSettingCriteria = new GraphSettingStructure();
        /// <summary>
        /// Cache of computed series, one ArrayList per channel and parameter at CP(channel,
        /// parameter), filled by getScaledValues and appended to by AddSample.
        /// </summary>
        private ArrayList CalcVals;
        /// <summary>
        /// Validity flag per [channel, parameter] for CalcVals; getScaledValues uses a cached
        /// series only while its flag is true.
        /// </summary>
        private Boolean[,] CalcValsOK;
        /// <summary>
        /// Lock taken by the methods here; LockObject exposes it so callers can lock on the same
        /// object.
        /// </summary>
        private Object lObject = new Object();
        private AssayHeader Header = new AssayHeader();
        private AssayValues Data = new AssayValues();
        /// <summary>
        /// Loaded from the CSV-delimiter setting each time Init_space runs, a tab by default.
        /// </summary>
        private string CSVdelimiter = "\t";
        #endregion
        /// <summary>
        /// Leaves the Header and Data lists null; Init, AddChannel, Load or SetAssayData must run
        /// before anything that reads them.
        /// </summary>
        public Stor()
        {
        }
        #region Save&Load
        /// <summary>
        /// The loop prefixes every type with a comma and Substring(1) drops the first one, e.g.
        /// types A and B give ,A,B and then A,B. An empty list writes nothing, so the previously
        /// stored filter stays.
        /// </summary>
        private void SaveLastDatafilterEvents(ArrayList selEvents)
        {
            if (selEvents != null)
            {
                String devEvTypesStr = "";
                foreach (DeviceEvent.DevEvType dets in selEvents) devEvTypesStr += "," + dets.ToString(); ;
                if (devEvTypesStr.Length > 1)
                {
                    devEvTypesStr = devEvTypesStr.Substring(1);
                    gSet.WStr("filtering", "events to show", devEvTypesStr);
                }
            }
        }
        /// <summary>
        /// Writes the crosshair modes as their integer enum values and the lengths, color and
        /// visibility as text, under the keys getGraphSetting reads.
        /// </summary>
        private void SaveLastGraphSetting(GraphSettingStructure graphSettingCriteria)
        {
            // AppSettings save
            gSet.WStr("graph", "Cursor mode horizontal", ((int)graphSettingCriteria.HorizontalCrosshairMode).ToString());
            gSet.WStr("graph", "Cursor size horizontal", graphSettingCriteria.HorizontalCrosshairLength.ToString());
            gSet.WStr("graph", "Cursor mode vertical", ((int)graphSettingCriteria.VerticalCrosshairMode).ToString());
            gSet.WStr("graph", "Cursor size vertical", graphSettingCriteria.VerticalCrosshairLength.ToString());
            gSet.WColor("graph", "CursorColor", graphSettingCriteria.CursorColor);
            gSet.WStr("graph", "CursorVisible", graphSettingCriteria.CursorVisible.ToString());
        }
        #endregion
        #region Index
        public int getTimeIndex(Double Time, int ChannelNr)
        {
            // Uses the current IsRawData flag to decide whether raw or scaled times are searched.
            return this.getTimeIndex(Time, ChannelNr, this.dataSettingCriteria.IsRawData);
        }
        /// <summary>
        /// Vrací nejbližší index pro požadovaný čas.
        /// </summary>
        /// <param name="Time">Čas</param>
        /// <returns>Nalezený index pro daný kanál</returns>
        public int getTimeIndex(Double Time, int ChannelNr, bool IsRealTime)
        {
            // Linear search that expects increasing times: it walks forward while the distance to
            // Time shrinks or stays equal and stops at the first sample where it grows, returning
            // the one before. E.g. times 0, 1, 2, 3 and Time 1.4 give distances 1.4, 0.4, 0.6, so
            // index 1. With equal distances the later index wins, and an empty channel gives 0.
            Double[] vals = new double[this.getSampCount(ChannelNr)];
            // IsRealTime is passed as the RawData flag, reference subtraction is off and the cache
            // is bypassed.
            vals = this.getScaledValues(ChannelNr, Stor.PARAMETER_TIMES, IsRealTime, false, false);
            int IndexFound = 0;
            Double minDif = 9.999999e+6;
            Double dif = 88888;
            for (int i = 0; i < vals.Length; i++)
            {
                dif = Math.Abs(vals[i] - Time);
                if (dif <= minDif)
                {
                    minDif = dif;
                    IndexFound = i;
                }
                else
                {
                    IndexFound = i - 1;
                    break;
                }
            }
            return IndexFound;
        }
        #endregion
        #region Validate

        public bool IsValidData()
        {
            // Zero minimum: true when the structure is valid and channel 0 holds at least one
            // sample.
            return this.IsValidData(0);
        }
        /// <summary>
        /// Vrací zda jsou v datové struktuře data
        /// </summary>
        /// <param name="SampCountMin">Minimální počet prvků v každém poli</param>
        /// <returns>Ano · Ne</returns>
        public bool IsValidData(Int32 SampCountMin)
        {
            // Only SampVals[0], the time list of channel 0, is counted, and its count must exceed
            // SampCountMin strictly.
            return this.IsValidStructure() && ((ArrayList)this.Data.SampVals[0]).Count > SampCountMin;
        }
        public bool IsConsistentSamples()
        {
            // Compares each channel's sample count with channel 0's under the lock; virtual
            // channels are included, and a single-channel assay is always consistent.
            int cnt;
            bool test;
            lock (lObject)
            {
                cnt = this.getSampCount(0);
                test = true;
                for (int i = 1; i < this.Header.ChanCount; i++) test = test && cnt == this.getSampCount(i);
                return test;
            }
        }
        public bool IsToShow(ArrayList Channels, ArrayList Params, ArrayList Events, DeviceEvent.DevEvStruct ev)
        {
            // An event is shown only when its type is in Events and both filter lists exist; a
            // null channel or parameter list hides the event, unlike IsChanParIncluded where null
            // means all.
            bool result = Events != null && Events.IndexOf(ev.DevEvType) >= 0 && Channels != null && Params != null;
            if (result)
            {
                int[] intFoChannels = new int[Channels.Count];
                // ArrayList.CopyTo into an int array requires every element to be a boxed int;
                // other element types throw.
                Channels.CopyTo(intFoChannels);
                int[] intForParams = new int[Params.Count];
                Params.CopyTo(intForParams);
                result = result && this.IsChanParIncluded(intFoChannels, intForParams, ev.ChanID, ev.ParID);
            }
            return result;
        }
        public bool IsChanParIncluded(int[] Channels1, int[] Parameters1, int[] Channels2, int[] Parameters2)
        {
            // Rules : 
            //        If channel1 or param1 == null => true
            //        If channel1 or param1 is Length=0 => false
            //        If channel1 or param1 is Length=1 && contains [-1] => true
            //        If channel2 or param2 == null => true 
            //        If channel2 or param2 is Length=0 => false 
            //        If channel2 or param2 is Length=1 && contains [-1] => true
            //

            Boolean channelOk = false;
            Boolean parameterOk = false;
            // The same rules are applied to channels and then to parameters. E.g. Channels1 {2, 5}
            // against Channels2 {5} matches because 5 is in both, while {2} against {5} does not;
            // Contains here is LINQ's Enumerable.Contains on arrays.
            if (Channels1 == null) channelOk = true;
            else
            {
                if (Channels1.Length == 0) return false;
                if (Channels1[0] == -1) channelOk = true;
                else if (Channels2 == null) channelOk = true;
                else
                {
                    if (Channels2.Length == 0) return false;
                    if (Channels2[0] == -1) channelOk = true;
                    else
                    {
                        for (int i = 0; i < Channels1.Length; i++) channelOk = channelOk || Channels2.Contains(Channels1[i]);
                    }
                }
            }
            if (Parameters1 == null) parameterOk = true;
            else
            {
                if (Parameters1.Length == 0) return false;
                if (Parameters1[0] == -1) parameterOk = true;
                else if (Parameters2 == null) parameterOk = true;
                else
                {
                    if (Parameters2.Length == 0) return false;
                    if (Parameters2[0] == -1) parameterOk = true;
                    else
                    {
                        for (int i = 0; i < Parameters1.Length; i++) parameterOk = parameterOk || Parameters2.Contains(Parameters1[i]);
                    }
                }
            }
            // Both halves must match; an empty array on either side has already returned false
            // above.
            return channelOk ? parameterOk : false;
        }

        public bool IsEventOnChannelParam(int[] ChanID, int[] ParID, DeviceEvent.DevEvStruct ev)
        {
            // A null filter accepts any event, otherwise one shared ID is enough. The event's own
            // ChanID and ParID are iterated, so the event must carry explicit arrays whenever the
            // matching filter is given.
            bool parOK = false;
            bool chOK = false;
            if (ParID == null)
            {
                parOK = true;
            }
            else
            {
                foreach (int i in ev.ParID) parOK = parOK || ParID.Contains(i);
            }
            if (ChanID == null)
            {
                chOK = true;
            }
            else
            {
                foreach (int j in ev.ChanID) chOK = chOK || ChanID.Contains(j);
            }
            return chOK ? parOK : false;
        }

        public bool IsMainParam(int ParameterNr)
        {
            // The parameter's unit is searched as a substring of the comma list from the settings,
            // Hz,AU by default, so with the default a unit of Hz or AU counts as main.
            String mainUnits = AppSettings.gSet.GStr("common", "main units", "Hz,AU");
            String ParUnit = getParUnit(ParameterNr);
            return mainUnits.IndexOf(ParUnit) >= 0;
        }
        public bool IsValidStructure()
        {
            // A usable structure needs more than one entry in SampVals, at least one channel and
            // at least two parameters, i.e. time plus one measured quantity.
            return Data.SampVals != null && Data.SampVals.Count > 1 && Header.ChanCount > 0 && Header.ParCount > 1;
        }
        public bool IsReference(int Channel)
        {
            // These flag lookups index per-channel ArrayLists, so a channel outside 0 to ChanCount
            // - 1 throws ArgumentOutOfRangeException.
            return (Boolean)this.Data.ChanIsReference[Channel];
        }
        public bool IsControl(int Channel)
        {
            return (Boolean)this.Data.ChanIsControl[Channel];
        }
        public bool IsVirtual(int Channel)
        {
            return (Boolean)this.Data.ChanIsVirtual[Channel];
        }
        #endregion
        #region Counts and indexes

        private int CP(int Channel, int Parameter)
        {
            // Flat index of a channel-parameter pair in SampVals, BaseLine, MultiFactor and
            // CalcVals.
            return this.CP(Channel, Parameter, ref Data);
        }
        private int CP(int Channel, int Parameter, ref AssayValues Data)
        {
            // Channels are laid out one after another with ParCount entries each; e.g. ParCount 3,
            // channel 2, parameter 1 gives 2 * 3 + 1 = 7.
            return Channel * Header.ParCount + Parameter;
        }
        private int CP0(int Channel, int Parameter)
        {
            return this.CP0(Channel, Parameter, ref Data);
        }
        private int CP0(int Channel, int Parameter, ref AssayValues Data)
        {
            // Same layout without the time parameter, so parameter 1 maps to offset 0; e.g.
            // ParCount 3, channel 2, parameter 1 gives 2 * 2 + 0 = 4. CheckPlotSetting calls it
            // only with parameters from 1 upward.
            return Channel * (Header.ParCount - 1) + (Parameter - 1);
        }

        #endregion
        #region DataChainge
        /// <summary>
        /// Kind of change passed to subscribers: Init after Init, the Experiment setter and the
        /// arithmetic operations that create or rename channels; Clear after Clear and a successful
        /// Load; ChangeChannel on renames and removals; ZeroData on baseline and constant changes;
        /// NewDeviceEvent and NewSample on additions.
        /// </summary>
        public enum DataChangeType { Init, Clear, ZeroData, ChangeChannel, NewDeviceEvent, NewSample, AddChannel, Nothing }
        public delegate void DataChangedHandler(DataChangeType typeOfChange);
        public event DataChangedHandler eDataChanged;
        /// <summary>
        /// Set false to suppress notifications during batch changes; RebuildFlagsCtrlRef restores
        /// the previous value afterwards, while SetBaseLine(index, channel) sets it back to true.
        /// </summary>
        private bool eDataChangedEnabled = true;
        public bool EDataChangedEnabled
        {
            get { return eDataChangedEnabled; }
            set { eDataChangedEnabled = value; }
        }
        private void raiseEdataChanged(DataChangeType typeOfChange)
        {
            // Raised synchronously on the calling thread, only when there is a subscriber and
            // notifications are enabled.
            if (this.eDataChanged != null && this.eDataChangedEnabled) this.eDataChanged(typeOfChange);
        }
        #endregion
        #region Change channel parameters General
        /// <summary>
        /// Vrací strukturu s hlavičkou.
        /// </summary>
        public AssayHeader Head
        {
            // Returns a copy of the Header struct: assigning fields of the copy leaves the store
            // unchanged, but its ArrayList fields are the store's own lists, so adding to or
            // editing them changes the store.
            get { return this.Header; }
        }
        /// <summary>
        /// Vrací verzi datového formátu
        /// </summary>
        public String Version
        {
            get { return this.Header.Version; }
        }
        /// <summary>
        /// Vrací a nastavuje popis experimentu
        /// </summary>
        public String Experiment
        {
            get { return this.Header.Experiment; }
            set
            {
                // Raises Init rather than a narrower change type.
                this.Header.Experiment = value;
                this.raiseEdataChanged(DataChangeType.Init);
            }
        }
        /// <summary>
        /// Nastavuje datum a čas
        /// </summary>
        public DateTime DateTime
        {
            get { return this.Header.DateTime; }
            set
            {
                lock (this.lObject)
                {
                    this.Header.DateTime = value;
                }
            }
        }
        /// <summary>
        /// Nastaví počet kanálů
        /// </summary>
        public Int32 ChanCount
        {
            // Counts virtual channels too; loops over real channels here test ChanIsVirtual.
            get { return this.Header.ChanCount; }
        }
        /// <summary>
        /// Vrací pole jmen kanálů
        /// </summary>
        public ArrayList ChanNames
        {
            get { return this.Header.ChanNames; }
        }
        /// <summary>
        /// Vrací pole barev kanálů
        /// </summary>
        public ArrayList ChanColors
        {
            get { return this.Header.ChanColors; }
        }
        /// <summary>
        /// Vrací počet parametrů
        /// </summary>
        public Int32 ParCount
        {
            get { return this.Header.ParCount; }
        }
        /// <summary>
        /// Vrací index časového parametru 
        /// </summary>
        public int ParTimes
        {
            get
            {
                // Always 0, because time is stored as parameter 0 of every channel.
                return Stor.PARAMETER_TIMES;
            }
        }
        public ArrayList DeviceEvents
        {
            get { return this.Header.DeviceEvents; }
        }
        public MemoryStream LabBookContent
        {
            get { return this.Header.LabBookStream; }
            // Stores the caller's stream object itself; it is serialized with the header on save.
            set { this.Header.LabBookStream = value; }
        }
        /// <summary>
        /// Meta informations get or set property Hasthable
        /// </summary>
        public Hashtable MetaInformation
        {
            get { return this.Header.MetaInformation; }
            set { this.Header.MetaInformation = value; }
        }
        public ArrayList ChanDetectionSpotID
        {
            get { return this.Header.ChanDetectionSpotID; }
            set { this.Header.ChanDetectionSpotID = value; }
        }
        public ArrayList ChanDetectionSpot 
        {
            get { return this.Header.ChanDetectionSpot; }
            set { this.Header.ChanDetectionSpot = value; }
        }

        public ArrayList KineticResults
        {
            get { return this.Header.KineticResults; }
            set { this.Header.KineticResults = value; }
        }

        #endregion
        #region Channels and data cursor management
        private int dataCursorChannel;
        private int dataCursorParameter;
        private int dataCursorIndex;
        public int DataCursorChannel
        {
            get { return this.dataCursorChannel; }
            // Out-of-range values are ignored without notice, leaving the previous channel.
            set { if (value < this.Head.ChanCount && value >= 0) this.dataCursorChannel = value; }
        }
        public int DataCursorParameter
        {
            get { return this.dataCursorParameter; }
            set { this.dataCursorParameter = value; }
        }
        public int DataCursorIndex
        {
            get { return this.dataCursorIndex; }
            // No range check here; Clear sets it to -1, outside the range of sample indexes.
            set { this.dataCursorIndex = value; }
        }
        #endregion
        #region Work with data
        public void Init(String[] ChanNames, String[] ParNames, String[] ParUnits)
        {
            Tools.Tools.ModuleInfo("Storage", Assembly.GetExecutingAssembly());

            // One parameter slot more than ParNames because parameter 0 is time; e.g. two names
            // give ParCount 3.
            Init_space(ChanNames.Length, ParNames.Length + 1);

            lock (lObject)
            {
                // Channel names also seed notes, tags and detection-spot IDs, so each of these
                // per-channel lists has ChanCount entries.
                Header.ChanNames.AddRange(ChanNames);
                Header.ChanNotes.AddRange(ChanNames);
                Header.ChanTags.AddRange(ChanNames);
                Header.ChanDetectionSpotID.AddRange(ChanNames);
                Header.DateTime = System.DateTime.Now;
                // Default experiment label: two-digit year, month and day of the creation time
                // followed by a dash.
                Header.Experiment = Header.DateTime.ToString("yyMMdd-");

                // Added first so that getNextParameterSetting, which uses the current count as
                // ParID, gives time ID 0 and the following names IDs 1, 2 and so on.
                ParameterSettingStructure psp = this.getNextParameterSetting("Time", "Sec");
                psp.Note = "Time in seccons since experimentstart";
                Header.ParamCriteria.Add(psp);

                for (int i = 0; i < ParNames.Length; i++)
                {
                    ParameterSettingStructure ps = this.getNextParameterSetting(ParNames[i], ParUnits[i]);
                    Header.ParamCriteria.Add(ps);
                }
                // Runs before channel colors are added below, so every plot entry here takes its
                // line color from the ini sections or, failing those, from GetNextColor.
                this.CheckPlotSetting(true);
                dataSettingCriteria.selChannels.Clear();
                // Selected channels and parameters are restored by name from settings sections;
                // names that no longer match a channel or parameter are dropped.
                string[] chslct = gSet.GSectionnLines("List of channels selected to show");
                for (int i = 0; i < chslct.Length; i++)
                {
                    Int32 indx;
                    if ((indx = Head.ChanNames.IndexOf(chslct[i])) >= 0) dataSettingCriteria.selChannels.Add(indx);
                }
                dataSettingCriteria.selParams.Clear();
                string[] palslct = gSet.GSectionnLines("List of parameters selected to show");
                Int32 id;
                for (int i = 0; i < palslct.Length; i++)
                {
                    if ((id = this.getParamNr(palslct[i])) >= 0) dataSettingCriteria.selParams.Add(id);
                }
                // Start index 0 and end index -1; the raw-data and reference-subtraction flags
                // come from the graph settings, off by default.
                dataSettingCriteria.selEvents = GetLastDatafilterEvents();
                dataSettingCriteria.IndexStart = 0;
                dataSettingCriteria.IndexEnd = -1;
                dataSettingCriteria.IsRawData = gSet.GBol("graph", "Show raw data", false);
                dataSettingCriteria.IsRefSubstract = gSet.GBol("graph", "Substract reference", false);

                // Replaces the empty structure created by Init_space with values from the
                // settings.
                graphSettingCriteria = this.getGraphSetting();

                for (int i = 0; i < Header.ChanCount; i++)
                {
                    // ChanColors gets one color per channel only here, after the plot entries
                    // above have taken theirs.
                    Header.ChanColors.Add(GetNextColor());
                    // Control and Reference channel assignments
                    Data.refChannelAssignment[i] = getChannelNr(gSet.GStr("reference channel assignment", (String)Header.ChanNames[i], "", false));
                    Data.ctrlChannelAssignment[i] = getChannelNr(gSet.GStr("control channel assignment", (String)Header.ChanNames[i], "", false));
                    // Calibration factors are read for parameters from 1 upward with 1-based
                    // channel numbers, e.g. channel 0 parameter 2 uses key channel_1 parameter_2;
                    // the default is 1, and the time factor keeps the 1 set by Init_space.
                    for (int j = 1; j < Header.ParCount; j++)
                    {
                        String iniKey = "channel_" + (i + 1).ToString() + " parameter_" + j.ToString();
                        Double calVal = AppSettings.gSet.GDouble("calibration factors", iniKey, 1);
                        Data.MultiFactor[CP(i, j)] = calVal;
                    }
                }
                // Turns the control assignments just read into virtual channels appended after the
                // real ones, so ChanCount can grow here; notifications are suppressed while it
                // runs.
                RebuildFlagsCtrlRef();
                this.CheckMetaInformationAll();
            }
            Trace.WriteLine("Storage created.", "Msg");
            // Raised after the lock has been released.
            raiseEdataChanged(DataChangeType.Init);
        }
        private void Init_space(int ChanCount, int ParCount)
        {
            // A fresh AssayValues is created under the lock; the overload below then allocates
            // each of its lists.
            lock (lObject) { Data = new AssayValues(); }
            Init_space(ChanCount, ParCount, ref Data);
        }
        private void Init_space(int ChanCount, int ParCount, ref AssayValues Data)
        {
            CSVdelimiter = gSet.GStr("application", "CSV-delimiter", "\t");
            lock (lObject)
            {
                Header.Version = VERSION;

                Header.ChanCount = ChanCount;
                Header.ParCount = ParCount;

                // Header lists are recreated empty; Init or AddChannel fill the per-channel ones
                // afterwards, except ChanDetectionSpot, which is numbered 1 to ChanCount below.
                Header.ChanNames = new ArrayList();
                Header.ChanNotes = new ArrayList();
                Header.ChanTags = new ArrayList();

                Header.ChanColors = new ArrayList();
                Header.ChanDetectionSpotID = new ArrayList();
                Header.ChanDetectionSpot = new ArrayList();

                Header.ParamCriteria = new ArrayList();
                Header.PlotCriteria = new ArrayList();
                Data.SampVals = new ArrayList();

                // Needs ChanCount and ParCount set above, since it sizes CalcVals and CalcValsOK
                // from them.
                initCalcVals();

                Header.DeviceEvents = new ArrayList();
                dataSettingCriteria = new DataSettingStructure();
                dataSettingCriteria.selChannels = new ArrayList();
                dataSettingCriteria.selParams = new ArrayList();
                dataSettingCriteria.selEvents = new ArrayList();

                graphSettingCriteria = new GraphSettingStructure();

                Data.BaseLine = new ArrayList();
                Data.MultiFactor = new ArrayList();

                Data.refChannelAssignment = new ArrayList();
                Data.ChanIsReference = new ArrayList();

                Data.ctrlChannelAssignment = new ArrayList();
                Data.ChanIsControl = new ArrayList();

                Data.virtChannelAssignment = new ArrayList();
                Data.ChanIsVirtual = new ArrayList();

                // Per-channel defaults: not a reference, control or virtual channel, no assignment
                // (-1), and detection spots numbered from 1.
                for (int i = 0; i < Header.ChanCount; i++)
                {
                    Header.ChanDetectionSpot.Add(i + 1);
                    Data.ChanIsReference.Add(false);
                    Data.refChannelAssignment.Add(-1);
                    Data.ChanIsControl.Add(false);
                    Data.ctrlChannelAssignment.Add(-1);
                    Data.ChanIsVirtual.Add(false);

                    ChannelVirtualStructure vis = default(ChannelVirtualStructure);
                    vis.Ch1 = -1;
                    vis.Ch2 = -1;
                    vis.OperationCode = -1;
                    Data.virtChannelAssignment.Add(vis);

                    // ParCount lists are appended channel after channel, which is the order
                    // CP(channel, parameter) expects; each pair starts with baseline 0 and factor
                    // 1.
                    for (int j = 0; j < Header.ParCount; j++)
                    {
                        //SampVals[numberChannel]=ArrayList
                        Data.SampVals.Add(new ArrayList());
                        // BaseLine[numberChannel,numberParameter]=double
                        Data.BaseLine.Add(0d);
                        Data.MultiFactor.Add(1d);
                    }
                }
                // Metadata and kinetic results start empty.
                Header.MetaInformation = new Hashtable();
                Header.KineticResults = new ArrayList();
            }
        }
        public void Clear()
        {
            // Channels, parameters, names, factors and assignments are kept; only samples,
            // baselines, events, cache validity and the data cursor are reset.
            lock (lObject)
            {
                for (int i = 0; i < Header.ChanCount; i++)
                {
                    for (int j = 0; j < Header.ParCount; j++)
                    {
                        Data.BaseLine[CP(i, j)] = 0.0;
                        ((ArrayList)Data.SampVals[CP(i, j)]).Clear();
                    }
                }
                Header.DeviceEvents.Clear();
                this.validateCalcData(false);
                this.dataCursorChannel = 0;
                this.dataCursorParameter = 0;
                // The cursor index is set to -1, outside the range of sample indexes.
                this.dataCursorIndex = -1;
            }
            raiseEdataChanged(DataChangeType.Clear);
        }
        private GraphSettingStructure getGraphSetting()
        {
            GraphSettingStructure g = new GraphSettingStructure();
            g.PlotAreaColor = gSet.GColor("graph", "PlotAreaColor", Color.White);
            // The same X-AutoScale interval key is read twice with different defaults: a stored 3
            // gives an interval of 3000 with autoscale enabled, while with both defaults the
            // interval is 5000 and autoscale is off.
            g.AutoscaleInterval = gSet.GInt("graph", "X-AutoScale interval", 5) * 1000;
            g.AutoscaleEnabled = gSet.GInt("graph", "X-AutoScale interval", 0) > 0;
            g.HorizontalCrosshairMode = (CursorCrosshairMode)gSet.GInt("graph", "Cursor mode horizontal", 0);
            g.HorizontalCrosshairLength = gSet.GInt("graph", "Cursor size horizontal", 10);
            g.VerticalCrosshairMode = (CursorCrosshairMode)gSet.GInt("graph", "Cursor mode vertical", 0);
            g.VerticalCrosshairLength = gSet.GInt("graph", "Cursor size vertical", 10);
            g.CursorColor = gSet.GColor("graph", "CursorColor", Color.DarkGray);
            g.CursorVisible = gSet.GBol("graph", "CursorVisible", false);
            return g;
        }
        private ParameterSettingStructure getNextParameterSetting(String ParameterName, String UnitsName)
        {
            ParameterSettingStructure ps = new ParameterSettingStructure();
            // ParID is the number of entries already in ParamCriteria, so each setting must be
            // added to that list, in parameter order, right after it is created.
            ps.ParID = Head.ParamCriteria.Count;
            ps.ParName = ParameterName;
            ps.ParUnit = UnitsName;
            return ps;
        }
        private void CheckMetaInformationAll(){
        }
        private void CheckMetaInformation(String key, Object factor)
        {
            // Adds the key or overwrites its value, so repeated calls keep one entry per key.
            if (!Header.MetaInformation.ContainsKey(key))
                {
                Header.MetaInformation.Add(key, factor);
                }
            else
            {
                Header.MetaInformation[key] = factor;
            }
        }
        private void CheckPlotSetting(Boolean IniPrefered)
        {
            // Rebuilds PlotCriteria with one entry per channel and per parameter from 1 upward,
            // keeping existing entries for pairs still present and dropping all others; the loops
            // run from the last channel and parameter down, so the list ends up in reverse order.
            ArrayList newPlotList = new ArrayList();
            for (int c = Header.ChanCount - 1; c >= 0; c--)
            {
                for (int p = Header.ParCount - 1; p >= 1; p--)
                {
                    PlotSettingStructure ps = new PlotSettingStructure();
                    int idx = this.seekPlotSetting(c, p);
                    if (idx < 0) ps = this.getNextPlotSetting(c, p, IniPrefered);
                    else ps = (PlotSettingStructure)Header.PlotCriteria[idx];
                    // Incomplete entries are repaired: a null line style becomes solid and a width
                    // of 0 or less becomes 1.
                    if (ps.LineStyle == null) ps.LineStyle = NationalInstruments.UI.LineStyle.Solid;
                    if (ps.LineWidth <= 0) ps.LineWidth=1.0f;
                    if ( ps.LineColor == Color.Empty ){
                         // An empty line color is taken from ChanColors at CP0(c, p) when that
                         // list is long enough and holds a non-empty color there; otherwise
                         // GetNextColor picks one.
                         if (Header.ChanColors.Count < this.ChanCount * (this.ParCount - 1) || Header.ChanColors[this.CP0(c, p)] == null || (Color)Header.ChanColors[this.CP0(c, p)] == Color.Empty)
                             ps.LineColor = GetNextColor();
                         else
                             ps.LineColor = (Color)Header.ChanColors[this.CP0(c, p)];
                    }
                    newPlotList.Add(ps);
                }
            }
            Header.PlotCriteria = newPlotList;
        }
        private PlotSettingStructure getNextPlotSetting(int ChannelNr, int ParamNr, Boolean IniPrefered)
        {
            // Starts from solid, width 1 and an empty color. With IniPrefered, a section <unit>
            // plot overrides these and a section <unit> plot <channel> overrides again, e.g. unit
            // Hz on channel 2 reads Hz plot, then Hz plot 2.
            String iniSection;
            PlotSettingStructure ps = new PlotSettingStructure();
            ps.ChanID = ChannelNr;
            ps.ParID = ParamNr;
            ps.LineColor = Color.Empty;
            ps.LineWidth = 1.0f;
            ps.LineStyle = NationalInstruments.UI.LineStyle.Solid;
            if (IniPrefered)
            {
                iniSection = getParUnit(ParamNr) + " plot";
                if (gSet.IsSection(iniSection)) setPlotFeature(ref ps, iniSection);

                iniSection = getParUnit(ParamNr) + " plot " + ChannelNr.ToString();
                if (gSet.IsSection(iniSection)) setPlotFeature(ref ps, iniSection);

                iniSection = getParUnit(ParamNr) + " plot " + ChannelNr.ToString();
                if (gSet.IsSection(iniSection)) setPlotFeature(ref ps, iniSection);
            }
            return ps;
        }
        private void setPlotFeature(ref PlotSettingStructure ps, string iniSection)
        {
            // Each key falls back to the value already in ps, so a section may set only some of
            // them.
            ps.LineColor = AppSettings.gSet.GColor(iniSection, "LineColor", ps.LineColor);
            ps.LineWidth = (float)AppSettings.gSet.GDouble(iniSection, "LineWidth", ps.LineWidth);
            ps.LineStyle = AppSettings.gSet.GLineStyle(iniSection, "LineStyle", ps.LineStyle);
        }
        private int seekPlotSetting(int ChannelNr, int ParamNr)
        {
            // IndexOf compares the structure by value and returns the first equal entry's
            // position; -1 when no entry has this channel and parameter.
            foreach (PlotSettingStructure ps in Header.PlotCriteria) if (ps.ChanID == ChannelNr && ps.ParID == ParamNr) 
                    return Header.PlotCriteria.IndexOf(ps);
            return -1;
        }
        private void RebuildFlagsCtrlRef()
        {
            // Reference and control flags are recomputed from the assignments: every channel
            // starts false, then each channel named by another channel's assignment is marked.
            this.Data.ChanIsReference = new ArrayList();
            this.Data.ChanIsControl = new ArrayList();
            for (int ch = 0; ch < Header.ChanCount; ch++)
            {
                this.Data.ChanIsReference.Add(false);
                this.Data.ChanIsControl.Add(false);
                this.Data.ChanIsVirtual.Add(false);
            }
            ArrayList virtChannelsRequests = new ArrayList();
            for (int ch = 0; ch < this.Header.ChanCount; ch++)
            {
                if ((int)this.Data.refChannelAssignment[ch] >= 0) // refernce channel assignment exist
                {
                    // Marks the reference channel, not the channel that uses it; e.g.
                    // refChannelAssignment[0] = 3 sets ChanIsReference[3].
                    Data.ChanIsReference[(int)Data.refChannelAssignment[ch]] = true;
                }
                if ((int)this.Data.ctrlChannelAssignment[ch] >= 0) // control channel assignment exist
                {
                    // Each control assignment also requests a virtual channel showing channel ch
                    // minus its control channel; OperationCode stays -1.
                    Data.ChanIsControl[(int)Data.ctrlChannelAssignment[ch]] = true;
                    ChannelVirtualStructure vis = default(ChannelVirtualStructure);
                    vis.Ch1 = ch;
                    vis.Ch2 = (int)Data.ctrlChannelAssignment[ch];
                    vis.OperationCode = -1;
                    virtChannelsRequests.Add(vis);
                }
            }
            // Drops every cached series, so values are recomputed after the flags change.
            this.initCalcVals();
            // Notifications raised by RemoveChannel during the rebuild are suppressed, and the
            // previous enabled state is restored afterwards.
            bool dataChangedWasEnabled = this.eDataChangedEnabled;
            this.eDataChangedEnabled = false;
            this.RebuildVirtualChannels(virtChannelsRequests);
            this.eDataChangedEnabled = dataChangedWasEnabled;
        }
        private void RebuildVirtualChannels(ArrayList virtChannelsRequests)
        {
            // Snapshot of the data settings taken before channels are removed and added, used at
            // the end to drop selections past the new channel count.
            DataSettingStructure ds = this.DataSettingCriteria;
            
            for (int ch = 0; ch<this.ChanCount ; ch++)
                if ((Boolean)this.Data.ChanIsVirtual[ch]){
                    this.RemoveChannel(ch);
                    ch = 0;
                }
            // Virtual flags and assignments are recreated as false and empty for the channels that
            // remain.
            Data.ChanIsVirtual = new ArrayList();
            Data.virtChannelAssignment = new ArrayList();
            for (int ch = 0; ch < this.Header.ChanCount; ch++)
            {
                Data.ChanIsVirtual.Add(false);

                ChannelVirtualStructure vis = default(ChannelVirtualStructure);
                vis.Ch1 = -1;
                vis.Ch2 = -1;
                vis.OperationCode = -1;
                Data.virtChannelAssignment.Add(vis);
            }
            foreach (ChannelVirtualStructure vis in virtChannelsRequests)
            {
                String virtChanName = getVirtChanName(vis);
                // A channel already carrying the generated name is reused; otherwise a new channel
                // is appended whose data are copied from the two source channels at this moment.
                int idx = Head.ChanNames.IndexOf(virtChanName);
                if (idx < 0)
                {
                    ArrayList newSampVals = new ArrayList();
                    // The new channel's time column is Ch1's scaled time series under the current
                    // data settings, and each other parameter is Ch1 minus Ch2 from
                    // getVirtualValues.
                    newSampVals.Add( new  ArrayList(this.getScaledValues(vis.Ch1, 0)));
                    for (int p = 1; p < Head.ParCount; p++) newSampVals.Add(new ArrayList(this.getVirtualValues(vis, p)));
                    idx = this.AddChannel(newSampVals, virtChanName, -1, "");
                }
                // Marked virtual after AddChannel, whose own defaults set the flag false.
                Data.virtChannelAssignment[idx] = vis;
                Data.ChanIsVirtual[idx] = true;

            };
            
            var newChanList = new ArrayList();
            if (ds.selChannels != null)
            {
                // Cloned before the live selection is cleared and refilled, so the loop reads the
                // old indexes; entries not below the new ChanCount are dropped.
                newChanList = (ArrayList)ds.selChannels.Clone();
                this.dataSettingCriteria.selChannels.Clear();
                foreach (Object oi in newChanList)
                {
                    int i = (int)oi;
                    if (i < this.ChanCount) this.dataSettingCriteria.selChannels.Add(i);
                }
            }
        }
        private String getVirtChanName(ChannelVirtualStructure vis)
        {
            // Two-digit, 1-based channel numbers joined by a dash; e.g. Ch1 2 and Ch2 4 give
            // 03-05.
            return String.Format("{0:00}-{1:00}", vis.Ch1 + 1, vis.Ch2 + 1);
        }
        private void initCalcVals()
        {
            // One empty cache list per channel and parameter in CP order, with every validity flag
            // false, so each series is recomputed on first use.
            CalcVals = new ArrayList();
            CalcValsOK = new Boolean[Header.ChanCount, Header.ParCount];
            this.validateCalcData(false);
            for (int ch = 0; ch < this.Header.ChanCount; ch++)
            {
                for (int par = 0; par < this.Header.ParCount; par++) CalcVals.Add(new ArrayList());
            }
        }
        private void validateCalcData(Boolean OK)
        {
            // Sets the validity flag of every parameter of every channel; false forces
            // getScaledValues to recompute.
            for (int ch = 0; ch < this.Header.ChanCount; ch++) this.validateCalcData(ch, OK);
        }
        private void validateCalcData(int Channel, Boolean OK)
        {
            for (int par = 0; par < this.Header.ParCount; par++) CalcValsOK[Channel, par] = OK;
        }
        public String getColumnName(int channel, int parameter)
        {
            return this.getColumnName(channel,parameter,false);
        }
        public String getColumnName(int channel, int parameter, Boolean ForDisp)
        {
            if(ForDisp)return getParName(parameter) + " [" + getParUnit(parameter) + "] on " + this.ChanNames[channel];
            else return parameter.ToString() + "_" + channel.ToString();
        }

        public AssayAllData GetAssayAllData()
        {
            // Copies the two structs; their ArrayList fields refer to the same lists as the store
            // at the time of the call.
            AssayAllData ada = new AssayAllData();
            ada.Header = this.Header;
            ada.Data = this.Data;
            return ada;
        }
        public ArrayList GetChanNumbers(Boolean OnlyRealData)
        {
            // With OnlyRealData, reference channels are left out; virtual channels are returned
            // either way.
            ArrayList channelNumbers = new ArrayList();
            for (int i = 0; i < this.Head.ChanCount; i++)
                if (!this.IsReference(i)) channelNumbers.Add(i);
                else if (!OnlyRealData) channelNumbers.Add(i);
            return channelNumbers;
        }
        public ArrayList GetParNumbers(Boolean OnlyRealData)
        {
            ArrayList parameterNumbers = new ArrayList();
            // OnlyRealData skips parameter 0, the time.
            int start = OnlyRealData ? 1 : 0;
            for (int i = start; i < this.Head.ParCount; i++)
                parameterNumbers.Add(i);
            return parameterNumbers;
        }
        /// <summary>
        /// Vrací číslo kanálu podle jména.
        /// </summary>
        /// <param name="ChName">Název kanálu</param>
        /// <returns>Číslo kanálu</returns>
        public int getChannelNr(String ChName)
        {
            // Exact, case-sensitive match against the stored names, which for channels added by
            // AddChannel include the number prefix; -1 when not found.
            return this.Header.ChanNames.IndexOf(ChName);
        }
        /// <summary>
        /// Vrací a nastavuje název kanálu.
        /// </summary>
        /// <param name="ChannelNr">Index kanálu</param>
        /// <returns>Název kanálu</returns>
        public void setChannelName(int ChannelNr, String Name)
        {
            // Renaming raises ChangeChannel.
            Header.ChanNames[ChannelNr] = Name;
            raiseEdataChanged(DataChangeType.ChangeChannel);
        }
        /// <summary>
        /// Vrací a nastavuje název kanálu.
        /// </summary>
        /// <param name="ChannelNr">Index kanálu</param>
        /// <returns>Název kanálu</returns>
        public String getChannelName(int ChanNr)
        {
            return (String)Head.ChanNames[ChanNr];
        }
        public String getChannelDetectionSpotID(int ChanNr)
        {
            // Entries are cast to String, so ChanDetectionSpotID must hold strings or null; the
            // spot numbers below are cast to int.
            return (String)Head.ChanDetectionSpotID[ChanNr];
        }
        public int getChannelDetectionSpot(int ChanNr)
        {
            return (int)Head.ChanDetectionSpot[ChanNr];
        }

        /// <summary>
        /// Vrací název parmetru
        /// Parameter je nazývan veličina  
        /// </summary>
        /// <param name="ParamNr">Číslo parametru</param>
        /// <returns>Název parametru</returns>
        public String getParName(int ParamNr)
        {
            // Looked up by position in ParamCriteria, which equals ParID when the entries were
            // added in order.
            return ((ParameterSettingStructure)Header.ParamCriteria[ParamNr]).ParName;
        }
        /// <summary>
        /// Vrací poznámku k parametru
        /// </summary>
        /// <param name="ParamNr">Číslo parametru</param>
        public String getParNote(int ParamNr)
        {
            return ((ParameterSettingStructure)Header.ParamCriteria[ParamNr]).Note;
        }
        /// <summary>
        /// Vrací jednotky parmetru
        /// </summary>
        /// <param name="ParamNr">Číslo parametru</param>
        /// <returns>Jednotky</returns>
        public String getParUnit(int ParamNr)
        {
            return ((ParameterSettingStructure)Header.ParamCriteria[ParamNr]).ParUnit;
        }
        /// <summary>
        /// Vrací číslo parmetru podle jména.
        /// </summary>
        /// <param name="ParName">Jméno parametru</param>
        /// <returns>Číslo parametru</returns>
        public int getParamNr(String ParName)
        {
            // Linear search by exact name; -1 when absent.
            for (int i = 0; i < Header.ParCount; i++) if (getParName(i) == ParName) return i;
            return -1;
        }
        public int getSampCount(int Channel)
        {
            // Counts the channel's time list; a negative channel means channel 0, and 0 is
            // returned while no valid data exist.
            if (this.IsValidData())
            {
                if (Channel < 0) return ((ArrayList)Data.SampVals[CP(0, 0)]).Count;
                else return ((ArrayList)Data.SampVals[CP(Channel, 0)]).Count;
            }
            return 0;
        }
        public ArrayList GetLastDatafilterEvents()
        {
            int ix;
            ArrayList ADevEvTypes = new ArrayList();
            // Reads a comma list; an empty string would split into one empty element, so in that
            // case the lines of the section List of events selected to show are used instead.
            // Names not found in DeviceEvent.DevEvTypesList are skipped.
            String devEvTypesStr = AppSettings.gSet.GStr("filtering", "events to show", "");
            char[] splitter = { ',' };
            String[] strDevEvTypes = devEvTypesStr.Split(splitter);
            if ( devEvTypesStr.Length == 0 )  strDevEvTypes = gSet.GSectionnLines("List of events selected to show");
            for (int i = 0; i < strDevEvTypes.Length; i++) if ((ix = DeviceEvent.DevEvTypesList.IndexOf(strDevEvTypes[i])) >= 0) ADevEvTypes.Add(DeviceEvent.DevEvTypes[ix]);
            return ADevEvTypes;
        }
        #endregion

        #region Files and Export
        public void SaveBiacoreFile(String fName, String Delimiter, DataSettingStructure filt, String fFormat)
        {
            // For the individual-injections format with more than one selected parameter the user
            // must confirm; any answer other than Yes cancels the export before the file is
            // touched.
            if (fFormat == "Biacore format, individual injections (*.txt)|*.txt" && filt.selParams.Count > 1)
                    if ( MessageBoxAdvanced.Show(0, "Warning ! \rThere is more parameters selected.\rDo you want to continue ?",
                                              "Biacore export ", 0x40034 )!= (int)System.Windows.Forms.DialogResult.Yes) return;

            Cursor.Current = Cursors.WaitCursor;
            Trace.TraceInformation("Saving data in biacore format into the file {0}", fName);

            ArrayList titles = new ArrayList();
            ArrayList evParams = new ArrayList();
            ArrayList evKonc = new ArrayList();
            ArrayList evKoncUnits = new ArrayList();
            ArrayList evChans = new ArrayList();
            ArrayList evs = new ArrayList();
            ArrayList evInjCounter = new ArrayList();
            ArrayList evInjTime = new ArrayList();
            ArrayList evTime = new ArrayList();

            // Captions depend on the format: the continuous format numbers injections per channel,
            // while the other two use a fixed counter and add captions for each injection.
            if (fFormat == "Biacore format, continiuous data (*.txt)|*.txt") titles = getCaptionsAnalyser(filt, false);
            else if (fFormat == "Biacore format, individual injections (*.txt)|*.txt")
            {
                // Channels whose tag is not a DevEvStruct get a user-note event for that channel
                // dated at the header time, so every tag is an event afterwards.
                for (int i = 0; i < this.Header.ChanCount; i++) 
                if (this.Header.ChanTags[i] == null || this.Header.ChanTags[i].GetType() != typeof(DeviceEvent.DevEvStruct))
                {
                    DeviceEvent.DevEvStruct dse = new DeviceEvent.DevEvStruct();
                    dse.ChanID = new int[]{i};
                    dse.RealTime = this.Header.DateTime;
                    dse.DevEvType = DeviceEvent.DevEvType.UserNote;
                    this.Header.ChanTags[i] = dse;
                }
                titles = getCaptionsAnalyser(filt, true);
                titles.AddRange(getCaptionsControlSW(filt, 1));
            }
            else if (fFormat == "Extended txt format (*.txt)|*.txt")
            {
                for (int i = 0; i < this.Header.ChanCount; i++)
                    if (this.Header.ChanTags[i] == null || this.Header.ChanTags[i].GetType() != typeof(DeviceEvent.DevEvStruct))
                    {
                        DeviceEvent.DevEvStruct dse = new DeviceEvent.DevEvStruct();
                        dse.ChanID = new int[] { i };
                        dse.RealTime = this.Header.DateTime;
                        dse.DevEvType = DeviceEvent.DevEvType.UserNote;
                        this.Header.ChanTags[i] = dse;
                    }
                titles = getCaptionsAnalyser(filt, true);
                // Each injection start event yields, per selected channel, one caption for time
                // and one per selected parameter, marked [*] when the injection reached that
                // channel and [ ] otherwise; parallel lists collect reagent, concentration, unit,
                // a 0 counter, injection time and real time for the block written at the top of
                // the file.
                evs = getInjectEvents(filt, 1);
                foreach (DeviceEvent.DevEvStruct dse in evs)
                {
                    for (int i = 0; i < this.Header.ChanCount; i++)
                    {
                        if (filt.selChannels.Contains(i))
                        {
                            for (int par = 0; par < this.Header.ParCount; par++)
                            {
                                if (par == 0 || filt.selParams.Contains(par))
                                {

                                    Boolean bChan = dse.ChanID.Contains(i);
                                    String Reagent = ((DeviceEvent.DevEvContentInjection)dse.Content).Reagent;
                                    String konc = String.Format("{0:f}", ((DeviceEvent.DevEvContentInjection)dse.Content).Concentration);
                                    String unit = ((DeviceEvent.DevEvContentInjection)dse.Content).ConcentrationUnit;
                                    String title = "ch:" + (i + 1).ToString() + " " + Reagent + " " + konc + unit;
                                    if (bChan) title = "[*]" + title;
                                    else title = "[ ]" + title;
                                    title = title + " [" + ((ParameterSettingStructure)this.Header.ParamCriteria[par]).ParUnit + "]";
                                    titles.Add(title);

                                    evKonc.Add(((DeviceEvent.DevEvContentInjection)dse.Content).Reagent);
                                    evParams.Add(konc);
                                    evKoncUnits.Add(unit);
                                    evChans.Add(dse.ChanID);
                                    evInjCounter.Add("0");
                                    // Injection duration as 60 times volume over flow rate, e.g.
                                    // volume 50 and flow rate 25 give 120.0.
                                    double t = 60.0 * ((DeviceEvent.DevEvContentInjection)dse.Content).Volume / ((DeviceEvent.DevEvContentInjection)dse.Content).FlowRate;
                                    evInjTime.Add(String.Format("{0:0.0}", t));
                                    evTime.Add(dse.RealTime.ToString());
                                }
                            }
                        }
                    }
                }
            }

            ArrayList s = null;
            if (fFormat == "Biacore format, continiuous data (*.txt)|*.txt") s = getSamplesAnalyser(filt);
            else if (
                   fFormat == "Biacore format, individual injections (*.txt)|*.txt" ||
                   fFormat == "Extended txt format (*.txt)|*.txt"
                )
                {
                    s = getSamplesAnalyser(filt);
                    // Both injection-based formats append column segments cut around each
                    // injection; only the individual-injections format limits them to the channels
                    // the injection reached.
                    s.AddRange(getSamplesControlSW(filt, fFormat == "Biacore format, individual injections (*.txt)|*.txt"));
                }
            FileStream fStream = null;            
            try
            {
                // File.Create truncates an existing file of that name.
                fStream = File.Create(fName);
                using (fStream)
                {
                    if (fFormat == "Extended txt format (*.txt)|*.txt")
                    {
                        // The extended format starts with one tab-separated line per injection
                        // caption, pairing the last c captions with the event data gathered above,
                        // whatever Delimiter is.
                        int c = evInjCounter.Count;
                        for (int i = 0; i < c; i++)
                        {
                            String tag = (String)titles[titles.Count - c + i] + "\t" + (String)evKonc[i] + "\t" + (String)evParams[i] + "\t" + (String)evKoncUnits[i] + "\t" + (String)evInjCounter[i] + "\t" + (String)evInjTime[i] + "\t" + (String)evTime[i];
                            Tools.Tools.WriteTextLine(fStream, tag + "\r\n");
                        }
                    }
                    String outLn = "";
                    for (int i = 0; i < titles.Count; i++) outLn = outLn + titles[i] + Delimiter;
                    // Removes the final character, the trailing delimiter when Delimiter is one
                    // character long, and ends the header line.
                    if (titles.Count > 0) outLn = outLn.Substring(0, outLn.Length - 1) + "\r\n";
                    Tools.Tools.WriteTextLine(fStream, outLn);
                    // WriteSamples disposes fStream in its own using block, so the stream is
                    // closed when it returns.
                    this.WriteSamples(fStream, Delimiter, s);
                    fStream.Close();
                }
            }
            catch (Exception x)
            {
                // Errors are logged and shown in a message box, not rethrown, and the method
                // returns nothing, so callers cannot tell whether the file was written.
                Trace.TraceError("Error /hjksyo5/ by saving data into textfile {0} : {1}", fName, x.Message);
                MessageBox.Show(x.Message, "Error :", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
            Cursor.Current = Cursors.Default;
    }
        private void WriteSamples(FileStream fStream, String Delimiter, ArrayList outVals)
        {
            // Writes the columns side by side; the longest column sets the number of rows and
            // shorter columns leave empty cells, e.g. columns of 3 and 5 values give 5 rows with
            // two empty cells in the first column. Each value is formatted with four decimals.
            int outValsCount = outVals.Count;
            int maxSampCount = 0;
            for (int ch = 0; ch < outVals.Count; ch++)
            {
                int sampCount = ((ArrayList)outVals[ch]).Count;
                maxSampCount = sampCount > maxSampCount ? sampCount : maxSampCount;
            }
            
            using (fStream)
            {
                for (int i=0;i<maxSampCount;i++)
                {
                    String line = "";
                    for (int oCh=0;oCh < outValsCount;oCh++)
                    {
                        String result;
                        // Entries are unboxed as double, so every column must hold doubles.
                        if (i < ((ArrayList)outVals[oCh]).Count) result = String.Format("{0:F4}", (double)((ArrayList)outVals[oCh])[i]);
                        else result = "";
                        line = line + result + Delimiter;
                    }
                    if (line.Length > 1) line = line.Substring(0, line.Length - 1) + "\r\n";
                    Tools.Tools.WriteTextLine(fStream, line);
                }
            }

        }
        private ArrayList getInjectEvents(DataSettingStructure filt, int injCounterStart)
        {
            // Collects the InjectionStartInject events in list order, as stored.
            ArrayList result = new ArrayList();
            int InjCounter = injCounterStart;
            foreach (DeviceEvent.DevEvStruct existEvent in Header.DeviceEvents)
            {
                if (existEvent.DevEvType == DeviceEvent.DevEvType.InjectionStartInject)
                {
                    DeviceEvent.DevEvStruct dse = existEvent;
                    DeviceEvent.ExplicitChannelsparameters(ref dse, Head.ChanCount, Head.ParCount);
                    InjCounter += 1;
                    result.Add(existEvent);
                }
            }
            return result;
        }
        private ArrayList getCaptionsControlSW(DataSettingStructure filt, int injCounterStart)
        {
            // For each injection and each selected channel it reached: one caption ending _X and
            // one per selected parameter from 1 upward. The counter is incremented before use, so
            // with injCounterStart 1 the first injection is numbered 2.
            ArrayList result = new ArrayList();
            int InjCounter = injCounterStart;
            foreach (DeviceEvent.DevEvStruct existEvent in Header.DeviceEvents)
            {
                if (existEvent.DevEvType == DeviceEvent.DevEvType.InjectionStartInject)
                {
                    DeviceEvent.DevEvStruct dse = existEvent;
                    DeviceEvent.ExplicitChannelsparameters(ref dse, Head.ChanCount, Head.ParCount);
                    InjCounter += 1;
                    String BiacorePref = DeviceEvent.getEventString(dse, DevEvStrig.BiaCorePrefix);
                    foreach (int ch in dse.ChanID)
                        if (filt.selChannels.Contains(ch))
                        {
                            result.Add(BiacorePref + "Fc=" + (ch + 1).ToString() + " - " + InjCounter.ToString() + "_X");
                            // (char)(88 + par) is X for parameter 0, Y for 1 and Z for 2.
                            foreach (int par in dse.ParID)
                                if (par != 0 && filt.selParams.Contains(par)) result.Add(BiacorePref + "Fc=" + (ch + 1).ToString() + " - " + InjCounter.ToString() + "_" + (char)(88 + par));
                        }
                }
            }
            return result;
        }
        private ArrayList getCaptionsAnalyser(DataSettingStructure filt, Boolean FixedInjCounter)
        {
            // One block of captions per selected channel, only when some parameter is selected: a
            // time caption plus one per selected parameter, each of the form All_Fc=<detection
            // spot> - <n>_<letter>.
            ArrayList titles = new ArrayList();
            int InjCounter = 1; // The resultant number 00 to infinity is to final corrected on the output
            ArrayList evTimes = new ArrayList();
            for (int ch = 0; ch < this.Header.ChanCount; ch++)
            {
                if (filt.selChannels.Contains(ch))
                {

                    // looking for Events to assign DetectionSpot On Name of channel
                    DeviceEvent.DevEvStruct InjectionStartEvent = new DeviceEvent.DevEvStruct();
                    // The last injection start event in list order that reached this channel is
                    // kept; a channel with none keeps a default event.
                    foreach (DeviceEvent.DevEvStruct evAll in this.Header.DeviceEvents)
                    {
                        DeviceEvent.DevEvStruct ev = evAll;
                        DeviceEvent.ExplicitChannelsparameters(ref ev, Head.ChanCount, Head.ParCount);
                        if (ev.DevEvType == DeviceEvent.DevEvType.InjectionStartInject && ev.ChanID.Contains(ch)) InjectionStartEvent = ev;
                    }
                    // Channels injected at the same real time share a number: n is the position of
                    // that time in evTimes, in order of first appearance, plus 1; with
                    // FixedInjCounter every caption uses 1. E.g. detection spot 3, second distinct
                    // time, parameter 0 gives All_Fc=3 - 2_X.
                    if (!evTimes.Contains(InjectionStartEvent.RealTime)) evTimes.Add(InjectionStartEvent.RealTime);
                    InjCounter = evTimes.IndexOf(InjectionStartEvent.RealTime);

                    string BiacoreChanPref = DeviceEvent.getEventString(InjectionStartEvent, DevEvStrig.BiaCorePrefix);

                    // Every caption built below uses the prefix All_.
                    BiacoreChanPref = "All_";
                    int ch1 = ch;
                    if (ch1 < 0) ch1 = 0;
                    if (filt.selParams.Count > 0)
                    {
                        for (int par = 0; par < this.Header.ParCount; par++)
                        {
                            if (par == 0 || filt.selParams.Contains(par))
                            {
                                titles.Add(BiacoreChanPref + "Fc=" + getChannelDetectionSpot(ch1).ToString()+" - " + (  (FixedInjCounter ? 0 : InjCounter) + 1  ).ToString() + "_" + (char)(88 + par));
                            }
                        }
                    }
                }
            }
            return titles;
        }
        /// <returns>
        /// Parameters are returned in the order as they are in the select-parameter-list :
        /// Ch1_Param0, Ch1_Param1, ..., Ch2_Param0, Ch2_Param1, ...
        /// </returns>
        private ArrayList getSamplesControlSW(DataSettingStructure filt, Boolean onlyEffectedChannels)
        {
            // For each injection start event, one segment per selected channel, limited to
            // channels the injection reached when onlyEffectedChannels is true: a time column and
            // one column per selected parameter from 1 upward, all cut over the same sample index
            // range.
            ArrayList outVals = new ArrayList();
            int InjCounter = 0;
            foreach (DeviceEvent.DevEvStruct existEvent in Header.DeviceEvents)
            {
                if (existEvent.DevEvType == DeviceEvent.DevEvType.InjectionStartInject)
                {
                    DeviceEvent.DevEvStruct dse = existEvent;
                    DeviceEvent.ExplicitChannelsparameters(ref dse, Head.ChanCount, Head.ParCount);
                    InjCounter += 1;

                    DeviceEvent.DevEvStruct token = dse;
                    // Segment start: the nearest event before the injection, more than 1 earlier
                    // in SampTime, that starts or stops a cycle or stops an injection; its time is
                    // converted to an index on channel 0's raw times.
                    DeviceEvent.DevEvStruct dseEnd = this.FindEvent(token, new[] { DeviceEvent.DevEvType.InjectionStartCycle, DeviceEvent.DevEvType.InjectionStopCycle, DeviceEvent.DevEvType.InjectionStopInject }, false);
                    int startIndex = getTimeIndex(dseEnd.SampTime, 0, true);

                    token = dse;
                    // Segment end: the nearest following cycle start or stop or injection start.
                    // When nothing matches, the event comes back with SampTime 0; in that case, or
                    // when the end lies before the start, the end is start time plus injection
                    // duration plus dissociation time, e.g. 100 + 60 * 50 / 25 + 300 = 520.
                    DeviceEvent.DevEvStruct stopEvent = this.FindEvent(token, new[] { DeviceEvent.DevEvType.InjectionStopCycle, DeviceEvent.DevEvType.InjectionStartCycle, DeviceEvent.DevEvType.InjectionStartInject }, true);
                    Double stopTime = stopEvent.SampTime;
                    if (stopTime == 0 || stopTime < dseEnd.SampTime)
                    {
                        Double time = 60.0 * ((DeviceEvent.DevEvContentInjection)dse.Content).Volume / ((DeviceEvent.DevEvContentInjection)dse.Content).FlowRate;
                        stopTime = dseEnd.SampTime + time + ((DeviceEvent.DevEvContentInjection)dse.Content).DissociationTime;
                    }
                    int endIndex = getTimeIndex(stopTime, 0, true);
                    for (int ch = 0; ch < Header.ChanCount; ch++)
                        if (filt.selChannels.Contains(ch))
                        {
                            if (!onlyEffectedChannels || (onlyEffectedChannels && dse.ChanID.Contains(ch)))
                            {
                                ArrayList newAL;
                                // Scaled values with reference subtraction on and the cache
                                // bypassed; the time column passes the injection time minus the
                                // channel's time baseline as the last GetPartArrayList argument,
                                // parameter columns pass 0.
                                Tools.Tools.GetPartArrayList(getScaledValues(ch, 0, false, true, false), startIndex, endIndex, out newAL, dse.SampTime - getBaseLine(ch, 0));
                                outVals.Add(newAL);
                                foreach (int par in dse.ParID)
                                {
                                    if (par != 0 && filt.selParams.Contains(par))
                                    {
                                        ArrayList newAL1;
                                        Tools.Tools.GetPartArrayList(getScaledValues(ch, par, false, true, false), startIndex, endIndex, out newAL1, 0);
                                        outVals.Add(newAL1);
                                    }
                                }
                            }
                        }
                }
            }
            return outVals;
        }
        private ArrayList getSamplesAnalyser(DataSettingStructure filt)
        {
            // Whole series per selected channel, from index 0 to the channel's last sample: a time
            // column, then each selected parameter from 1 upward, scaled with reference
            // subtraction and without the cache.
            ArrayList outVals = new ArrayList();
            int startIndex = 0;
            for (int ch = 0; ch < Header.ChanCount; ch++)
                if (filt.selChannels.Contains(ch))
                {

                    //local current
                    int endIndex = this.getSampCount(ch) - 1;
                    ArrayList newAL;
                    Tools.Tools.GetPartArrayList(getScaledValues(ch, 0, false, true, false), startIndex, endIndex, out newAL, 0);
                    outVals.Add(newAL);
                    for (int par = 0; par < Header.ParCount; par++)
                    {
                        if (filt.selParams.Contains(par)){
                            if (par != 0)
                            {
                                ArrayList parValues;
                                Tools.Tools.GetPartArrayList(getScaledValues(ch, par, false, true, false), startIndex,
                                                                endIndex, out parValues,0);
                                outVals.Add(parValues);
                            }
                        }
                    }
                }
            return outVals;
        }

        public void SaveTextFile(String fName, String Delimiter, DataSettingStructure filt)
        {
            Cursor.Current = Cursors.WaitCursor;
            Trace.TraceInformation("Saving data into textfile {0}", fName);
            // Captions follow getDataCaptions: per channel a time column, then one per selected
            // parameter.
            String[] captions = this.getDataCaptions(filt.selChannels, filt.selParams);
            FileStream fStream = null;
            try
            {
                fStream = File.Create(fName);
                using (fStream)
                {
                    String line = "";
                    for (int i = 0; i < captions.Length; i++) line = line + captions[i] + Delimiter;
                    // With no selected channel the line is empty and Substring throws
                    // ArgumentOutOfRangeException, which the catch below reports.
                    line = line.Substring(0, line.Length - 1) + "\r\n";
                    Tools.Tools.WriteTextLine(fStream, line);
                    this.WriteDataSamples(fStream, Delimiter, filt);
                }
                fStream.Close();
            }
            catch (Exception x)
            {
                Trace.TraceError("Error /hjksyo5/ by saving data into textfile {0} : {1}", fName, x.Message);
                MessageBox.Show(x.Message, "Error :", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
            finally
            {
                // Closing a stream already disposed by the using blocks has no further effect.
                if (fStream != null) fStream.Close();
            }
            Cursor.Current = Cursors.Default;
        }
        private void WriteDataSamples(FileStream fStream, String Delimiter, DataSettingStructure filt)
        {
            // Rows follow channel 0's sample count; shorter series leave blank cells and longer
            // ones are cut off.
            int Cnt = this.getSampCount(0);
            int chCnt = filt.selChannels.Count;
            int pCnt = filt.selParams.Count;
            // Columns come from getScaledArray with the current display flags and the cache, in
            // the same order as the captions.
            Double[][] scVals = this.getScaledArray(filt.selChannels, filt.selParams);

            using (fStream)
            {
                String line = "";
                for (int i = 0; i < Cnt; i++)
                {
                    line = "";
                    int col = -1;
                    for (int c = 0; c < chCnt; c++)
                    {
                        col++;
                        // Time cells use parameter 0's unit format, the other cells the format of
                        // their parameter.
                        if (scVals.Length > col && scVals[col].Length > i) //Cas
                            line = line + FormatedValue(0, scVals[col][i]);                        
                        line += Delimiter; 
                        
                        for (int p = 0; p < pCnt; p++)
                        {
                            col ++;
                            if (scVals.Length > col && scVals[col].Length > i)
                                line = line + FormatedValue((int)filt.selParams[p], scVals[col][i]);                        
                            line += Delimiter; 
                        
                        }

                    }
                    if (line.Length > 1) line = line.Substring(0, line.Length - 1) + "\r\n";
                    Tools.Tools.WriteTextLine(fStream, line);
                }
            }
        }

        #endregion
        #region dataCount
        public string FormatedValue(int ParNumber, object SampleValue)
        {
            // The format string is looked up by unit; if String.Format rejects it, the error is
            // traced and the value's ToString is used instead.
            String unit = this.getParUnit(ParNumber);
            String formater = AppSettings.gSet.GFormat(unit);
            String result;
            try
            {
                result = String.Format(formater, SampleValue);
            }
            catch (Exception exc)
            {
                Trace.TraceError("Error /88rj3l8s/ by formating value {0} : {1}", SampleValue, exc.Message);
                result = SampleValue.ToString();
            }
            return result;
        }
        /// <summary>
        /// Vrací požadovanou hodnotu pro daný kanál a index na základě nastavených kriterií.
        /// </summary>
        /// <param name="Channel">Index kanálu</param>
        /// <param name="Index">Index požadované hodnoty</param>
        /// <returns>Požadovaná hodnota</returns>
        public double getScaledValue(Int32 Channel, Int32 Parameter, Int32 Index)
        {
            // Uses the current raw-data and reference-subtraction flags.
            return this.getScaledValue(Channel, Parameter, Index, dataSettingCriteria.IsRawData, dataSettingCriteria.IsRefSubstract);
        }
        public double getScaledValue(Int32 Channel, Int32 Parameter, Int32 Index, Boolean RawData, Boolean SubstractReference)
        {
            double sampVal;
            int Count;
            Boolean IsPar0 = Parameter == 0;
            lock (lObject)
            {
                Count = this.getSampCount(Channel);
                // An index past the end is clamped to the last sample, e.g. Index 10 with 8
                // samples reads index 7; negative indexes are left as they are.
                Index = Index >= Count ? Count - 1 : Index;

                try
                {
                    Boolean isVirtual = (Boolean)this.Data.ChanIsVirtual[Channel];
                    if (isVirtual)
                    {
                        // Virtual channels are computed from their two source channels at the same
                        // index.
                        return getVirtualValue((ChannelVirtualStructure)Data.virtChannelAssignment[Channel], Parameter, Index, RawData, SubstractReference);
                    }
                    if (RawData) return (double)((ArrayList)this.Data.SampVals[CP(Channel, Parameter)])[Index];
                    Int32 refCh;
                    refCh = (Int32)this.Data.refChannelAssignment[Channel];
                    // Reference subtraction never applies to time or to channels without a
                    // reference. With it the result is (value - reference value - (baseline -
                    // reference baseline)) * factor, e.g. 105, 103, 100, 101 and factor 2 give (2
                    // + 1) * 2 = 6.
                    if (SubstractReference && refCh >= 0 && !IsPar0)
                        return (
                             (Double)((ArrayList)this.Data.SampVals[CP(Channel, Parameter)])[Index]
                             - (Double)((ArrayList)this.Data.SampVals[CP(refCh, Parameter)])[Index]
                             - ((Double)this.Data.BaseLine[CP(Channel, Parameter)] - (Double)this.Data.BaseLine[CP(refCh, Parameter)])
                             )
                             * (Double)this.Data.MultiFactor[CP(Channel, Parameter)];
                    else

                        sampVal = ((Double)((ArrayList)this.Data.SampVals[CP(Channel, Parameter)])[Index] - (Double)this.Data.BaseLine[CP(Channel, Parameter)])
                              * (Double)this.Data.MultiFactor[CP(Channel, Parameter)];

                    // Without reference subtraction the result is (value - baseline) * factor,
                    // e.g. 105, baseline 100 and factor 2 give 10.
                    return sampVal;
                }
                catch (ArgumentOutOfRangeException exc)
                {
                    // An index still out of range, such as a negative one or any index on an empty
                    // channel, is traced and yields 0.
                    Trace.TraceError( " /TYQRWR234/ Index out of range during deleting", exc);
                }
                return 0;
            }
        }

        public double getVirtualValue( ChannelVirtualStructure vis, int Parameter, Int32 Index, Boolean RawData, Boolean SubstractReference)
        {
            // Both sources are read at the same index with the same flags; time is taken from Ch1,
            // other parameters are Ch1 minus Ch2.
            double sampVal1 = this.getScaledValue(vis.Ch1, Parameter, Index, RawData, SubstractReference);
            double sampVal2 = this.getScaledValue(vis.Ch2, Parameter, Index, RawData, SubstractReference);
            if (Parameter == 0) return sampVal1; 
            else return sampVal1 - sampVal2;
        }
        /// <summary>
        /// Vrací pole požadovaných hodnot pro daný kanál na základě nastavených kriterií.
        /// </summary>
        /// <param name="Channel">Index kanálu</param>
        /// <param name="Index">Index požadované hodnoty</param>
        /// <returns>Požadovaná hodnota</returns>
        public double[] getScaledValues(int Channel, int Parameter)
        {
            // Current flags, cache allowed.
            return this.getScaledValues(Channel, Parameter, dataSettingCriteria.IsRawData, dataSettingCriteria.IsRefSubstract, true);
        }
        public double[] getScaledValues(int Channel, int Parameter, Boolean RawData, Boolean SubstractReference, Boolean mayUseCalcValues)
        {
            double[] values;
            // Virtual channels are recomputed from their sources on each call and never cached.
            if ((Boolean)Data.ChanIsVirtual[Channel])
            {
                // first retrieving of calced values
                values = this.getVirtualValues((ChannelVirtualStructure)Data.virtChannelAssignment[Channel], Parameter, RawData, SubstractReference, mayUseCalcValues);
                return values;
            }
            // The cache holds whatever flags were in use when it was filled and is not keyed by
            // RawData or SubstractReference, which is why DataSettingCriteria and baseline changes
            // mark it stale.
            if ( CalcValsOK[Channel, Parameter] && mayUseCalcValues )
            {   // second using of loaded calced values;  only if CalcData are defined as OK 
                values = new double[((ArrayList)CalcVals[CP(Channel, Parameter)]).Count];
                ((ArrayList)CalcVals[CP(Channel, Parameter)]).CopyTo(values);
            }
            else // formula calculating of values and saving to CalcVals
            {
                if (RawData)
                {
                    values = new double[this.getSampCount(Channel)];
                    ((ArrayList)Data.SampVals[CP(Channel, Parameter)]).CopyTo(values);
                }
                else
                {
                    int refCh = (int)Data.refChannelAssignment[Channel];
                    Double baseLineVal = (Double)Data.BaseLine[CP(Channel, Parameter)];
                    Double multiFact = (Double)Data.MultiFactor[CP(Channel, Parameter)];
                    Double[] src = new double[this.getSampCount(Channel)];
                    ((ArrayList)Data.SampVals[CP(Channel, Parameter)]).CopyTo(src);
                    if (SubstractReference && refCh >= 0 && Parameter != 0)
                    {
                        Double[] refCh1Vals = new double[this.getSampCount(refCh)];
                        ((ArrayList)Data.SampVals[CP(refCh, Parameter)]).CopyTo(refCh1Vals);
                        Double refCh1baseLineVal = (Double)Data.BaseLine[CP(refCh, Parameter)];

                        // Series are paired index by index up to the shorter length, e.g. 10
                        // samples against a reference with 8 give 8 values.
                        int count = Math.Min(src.Length, refCh1Vals.Length);
                        values = new Double[count];
                        for (int i = 0; i < count; i++)
                            values[i] = (src[i] - refCh1Vals[i] - (baseLineVal - refCh1baseLineVal)) * multiFact;
                    }
                    else
                    {
                        values = new Double[src.Length];
                        for (int i = 0; i < values.Length; i++)
                            values[i] = (src[i] - baseLineVal ) * multiFact;
                    }
                }
                // Only computations allowed to use the cache refresh it and mark it valid.
                if (mayUseCalcValues)
                {
                    ((ArrayList)CalcVals[CP(Channel, Parameter)]).Clear();
                    ((ArrayList)CalcVals[CP(Channel, Parameter)]).AddRange(values);
                    CalcValsOK[Channel, Parameter] = true;
                }
            }
            return values;
        }
        public double[] getVirtualValues(ChannelVirtualStructure vis, int Parameter )
        {
            // Uses the current flags; the overload below reads its source channels without the
            // cache.
            return this.getVirtualValues(vis, Parameter, this.DataSettingCriteria.IsRawData, this.DataSettingCriteria.IsRefSubstract, true);
        }
        private double[] getVirtualValues(ChannelVirtualStructure vis, int Parameter, Boolean RawData, Boolean SubstractReference, Boolean mayUseCalcValues)
        {
            double[] values1 = this.getScaledValues(vis.Ch1, Parameter, RawData, SubstractReference, false);
            double[] values2 = this.getScaledValues(vis.Ch2, Parameter, RawData, SubstractReference, false);
            // Time is Ch1's series unchanged; other parameters are pairwise differences over the
            // shorter length.
            if (Parameter == 0)return values1;
             else {
                 int count = Math.Min(values1.Length , values2.Length);
                 double[] result = new Double[count];
                 for (int i = 0; i < count; i++) result[i] = values1[i] - values2[i];
                 return result;
            }
        }
        /* return values in MATRIX [rows][columns] 
         * raws => channels, columns => samples */
        public double[][] getScaledArray(ArrayList selChannels, ArrayList selParams)
        {
            // Current flags, cache allowed.
            return getScaledArray(selChannels, selParams, this.dataSettingCriteria.IsRawData,
                                                          this.dataSettingCriteria.IsRefSubstract, true);
        }
        public double[][] getScaledArray(ArrayList selChannels, ArrayList selParams, 
                                                                    Boolean RawData, Boolean SubstractReference, Boolean mayUseCalcValues)
        {
            int Cnt = this.getSampCount(0);
            int chCnt = selChannels.Count;
            int pCnt = selParams.Count;
            // Rows per channel: the time row, then one row per selected parameter, so 2 channels
            // with parameters p and q give 6 rows in the order t0, p0, q0, t1, p1, q1.
            Double[][] result = new Double[chCnt * (1 + pCnt)][];
            int r = -1; // row
            for (int c = 0; c < chCnt; c++)
            {
                result[r=r+1] = new Double[Cnt];
                result[r] = getScaledValues((int)selChannels[c],Stor.PARAMETER_TIMES,RawData,SubstractReference, mayUseCalcValues); //Times 
                for (int p = 0; p < pCnt; p++)
                {
                    result[r = r + 1] = new Double[Cnt];
                    result[r] = getScaledValues((int)selChannels[c], (int)selParams[p],RawData,SubstractReference, mayUseCalcValues); // c*p vals
                }
            }
            return result;
        }
        public String[] getDataCaptions(ArrayList selChannels, ArrayList selParams)
        {
            int chCnt = selChannels.Count;
            int pCnt = selParams.Count;
            // Same layout as getScaledArray, with Time as the caption of each channel's time
            // column.
            String[] result = new String[chCnt* (1+pCnt)];
            int r = -1; // row
            for (int c = 0; c < chCnt; c++)
            {
                result[r = r + 1] = "Time";
                for (int p = 0; p < pCnt; p++) 
                {                    
                    result[r = r + 1] = getColumnName((int)selChannels[c], (int)selParams[p], true);
                }
            }
            return result;
        }

        /// <summary>
        /// Vrací baseline pro daný kanál
        /// </summary>
        /// <param name="Channel">Index kanálu</param>
        /// <returns>BaseLine pro kanál</returns>
        public double getBaseLine(int Channel, int Parameter)
        {
            // Stored baseline, not scaled.
            return (Double)this.Data.BaseLine[CP(Channel, Parameter)];
        }

        #endregion
        #region Work with events 
        #region Metods for using for adding events
        /// <summary>
        /// Null channel or parameter arrays mean no restriction in IsEventOnChannelParam and
        /// IsChanParIncluded; the All variants list every current index explicitly.
        /// </summary>
        private int[] ArrParameters() { return null; }
        private int[] ArrParametersAll() { int[] arr = new int[Header.ParCount]; for (int i = 0; i < Header.ParCount; i++) arr[i] = i; return arr; }
        private int[] ArrParameters(int ParameterNR) { int[] arr = new int[1]; arr[0] = ParameterNR; return arr; }
        private int[] ArrChannels() { return null; }
        private int[] ArrChannelsAll() { int[] arr = new int[Header.ChanCount]; for (int i = 0; i < Header.ChanCount; i++) arr[i] = i; return arr; }
        private int[] ArrChannels(int ChannelNR) { int[] arr = new int[1]; arr[0] = ChannelNR; return arr; }
        private DeviceEvent.DevEvContentMessage gAppMsg(String msg)
        {
            DeviceEvent.DevEvContentMessage content = new DeviceEvent.DevEvContentMessage();
            content.Message = msg;
            return content;
        }
        #endregion
        private double getLastTime()
        {
            // Last raw time of channel 0, or 0 when there is no sample; the event helpers use it
            // as the default event time.
            if (!this.IsValidData()) return 0;
            return (Double)((ArrayList)Data.SampVals[0])[((ArrayList)Data.SampVals[0]).Count - 1];
        }
        public void AddUserNote(String Message)
        {
            this.AddUserNote(Message, this.getLastTime());
        }
        public void AddUserNote(String Message, double Time)
        {
            // User notes name every channel and parameter explicitly, while the app messages below
            // pass null lists unless a channel or parameter is given.
            this.AddDevEvent(Time, DeviceEvent.DevEvType.UserNote, this.gAppMsg(Message), this.ArrChannelsAll(), this.ArrParametersAll());
        }
        public void AddAppMessage(String Message)
        {
            this.AddAppMessage(Message, this.getLastTime());
        }
        public void AddAppMessage(String Message, double Time)
        {
            this.AddDevEvent(Time, DeviceEvent.DevEvType.AppMessage, this.gAppMsg(Message), this.ArrChannels(), this.ArrParameters());
        }
        public void AddAppMessage(String Message, int ChannelID)
        {
            this.AddAppMessage(Message, ChannelID, this.getLastTime());
        }
        public void AddAppMessage(String Message, int ChannelID, double Time)
        {
            this.AddDevEvent(Time, DeviceEvent.DevEvType.AppMessage, this.gAppMsg(Message), this.ArrChannels(ChannelID), this.ArrParameters());
        }
        public void AddAppMessage(String Message, int ChannelID, int ParameterID)
        {
            this.AddAppMessage(Message, ChannelID, ParameterID, this.getLastTime());
        }
        public void AddAppMessage(String Message, int ChannelID, int ParameterID, double Time)
        {
            this.AddDevEvent(Time, DeviceEvent.DevEvType.AppMessage, this.gAppMsg(Message), this.ArrChannels(ChannelID), this.ArrParameters(ParameterID));
        }
        public void AddInjectionStartCycle(String Message, Int32[] ChannelIDs) //Message Comment like Name 
        {
            // Cycle and injection events are stamped with the last time of channel 0 and carry the
            // given channel list with no parameter restriction.
            this.AddDevEvent(this.getLastTime(), DeviceEvent.DevEvType.InjectionStartCycle, this.gAppMsg(Message), ChannelIDs, this.ArrParameters());
        }
        public void AddInjectionStopCycle(String Message, Int32[] ChannelIDs)
        {
            this.AddDevEvent(this.getLastTime(), DeviceEvent.DevEvType.InjectionStopCycle, this.gAppMsg(Message), ChannelIDs, this.ArrParameters());
        }
        public void AddInjectionStartInject(DeviceEvent.DevEvContentInjection InjectionParams, Int32[] ChannelIDs)
        {
            this.AddDevEvent(this.getLastTime(), DeviceEvent.DevEvType.InjectionStartInject, InjectionParams, ChannelIDs, this.ArrParameters());
        }
        public void AddInjectionStopInject(String Message, Int32[] ChannelIDs)
        {
            this.AddDevEvent(this.getLastTime(), DeviceEvent.DevEvType.InjectionStopInject, this.gAppMsg(Message), ChannelIDs, this.ArrParameters());
        }
        public void AddDevEvent(double SampTime, DeviceEvent.DevEvType eType, Object eContent, Int32[] ChannelIDs, Int32[] ParameterIDs)
        {
            // Events are dropped without notice while no sample exists.
            if (!this.IsValidData()) return;
            DeviceEvent.DevEvStruct ev = new DeviceEvent.DevEvStruct();
            ev.SampTime = SampTime;
            // RealTime is the wall clock at the moment of adding; DelDeviceEvent later identifies
            // the event by this value.
            ev.RealTime = System.DateTime.Now;
            ev.DevEvType = eType;
            ev.Content = eContent;
            ev.ChanID = ChannelIDs;
            ev.ParID = ParameterIDs;
            lock (lObject) { Header.DeviceEvents.Add(ev); }
            // Re-sorted after each addition so searches and exports see events in SampTimeComparer
            // order.
            this.SortDevEvents();
            Trace.TraceInformation("new DeviceEvent " + eType.ToString() + " added on SampTime=" + SampTime.ToString());
            raiseEdataChanged(DataChangeType.NewDeviceEvent);
        }
        public void DelDeviceEvent(DeviceEvent.DevEvStruct dev)
        {       
            // Matches by RealTime only, so events sharing that timestamp are candidates for
            // removal too.
            for (int i = 0; i < Header.DeviceEvents.Count; i++) if (((DeviceEvent.DevEvStruct)Header.DeviceEvents[i]).RealTime == dev.RealTime) Header.DeviceEvents.RemoveAt(i);
            SortDevEvents();
        }
        private void SortDevEvents()
        {
            Header.DeviceEvents.Sort(new SampTimeComparer(this));
        }
        public DeviceEvent.DevEvStruct FindEvent(DeviceEvent.DevEvStruct StartEvent, DeviceEvent.DevEvType[] TypeEvents, bool DirectionForward)
        {
            // Searches from the given event's sample time on all channels; when nothing matches,
            // the overload below returns a default event whose SampTime is 0.
            return this.FindEvent(StartEvent.SampTime, TypeEvents, DirectionForward);
        }
        private DeviceEvent.DevEvStruct FindEvent(double StartTime, DeviceEvent.DevEvType[] TypeEvents, bool DirectionForward)
        {
            DeviceEvent.DevEvStruct evFound ;
            if (this.FindEvent(StartTime, TypeEvents, DirectionForward, null, out evFound)) return evFound;
            return new DeviceEvent.DevEvStruct();
        }
        /// <summary>
        /// Find event on channels ( and every parameter ) beggining on StartTime. Note that events and sample may not be consistent in time.
        /// </summary>
        /// <param name="DirectionForward">true find event                    in time domain forward, 
        ///                                false find event (starting from the right to left) in time domain backward </param>
        public bool FindEvent(double StartTime, DeviceEvent.DevEvType[] TypeEvents, bool DirectionForward, Int32[] ChanID, out DeviceEvent.DevEvStruct evFound)
        {
            bool evFind = false;
            DeviceEvent.DevEvStruct result = new DeviceEvent.DevEvStruct();
            result.SampTime = StartTime;
            // The result starts as a default event carrying the last (forward) or first (backward)
            // raw time of channel 0, and is returned with false when no event qualifies.
            if (DirectionForward) result.SampTime = this.getScaledValue(0, 0, this.getSampCount(0) - 1, true, false);
            else result.SampTime = this.getScaledValue(0, 0, 0, true, false);

            // Only events closer to StartTime than this bound can qualify.
            double minTimeDis = 86401 ; // dots by 0.5 (or 0.05?) will be some problems
            
            foreach (DeviceEvent.DevEvStruct ev in this.Header.DeviceEvents)
            {
                if (TypeEvents.Contains(ev.DevEvType))
                {
                    // Forward: events later than StartTime by more than 1, the nearest winning;
                    // e.g. StartTime 100 with events at 100.5, 130 and 250 picks 130. Backward is
                    // the mirror image.
                    if (DirectionForward && ev.SampTime > StartTime) 
                        if (ev.SampTime - StartTime < minTimeDis && ev.SampTime - StartTime > 1 )
                        {
                            // A null ChanID accepts events on any channel; parameters are not
                            // filtered.
                            if (IsEventOnChannelParam(ChanID, null, ev))
                            {
                                minTimeDis = ev.SampTime - StartTime;
                                result = ev;
                                evFind = true;
                            }
                        }
                    if (!DirectionForward && ev.SampTime < StartTime)
                        if (StartTime - ev.SampTime < minTimeDis && StartTime - ev.SampTime > 1 )
                        {
                            if (this.IsEventOnChannelParam(ChanID, null, ev))
                            {
                                minTimeDis = StartTime - ev.SampTime;
                                result = ev;
                                evFind = true;
                            }
                        }
                }
            }
            evFound = result;
            return evFind;
        }

        public bool findEventToCut(DeviceEvent.DevEvType eType, out DeviceEvent.DevEvStruct EventToMove, out double TimeToMoveOn)
        {
            // Returns false with a default event when no data exist or nothing qualifies, since
            // the result is judged by EventToMove.SampTime being non-zero.
            EventToMove = new DeviceEvent.DevEvStruct();
            TimeToMoveOn = 0;
            double firstEventTime = 86401; 
            double minTimeSetZeroPnt = 86401;
        
            if ( IsValidData() )
            {
                for ( int i = 0; i < Header.DeviceEvents.Count; i++ )
                {
                    DeviceEvent.DevEvStruct dev = (DeviceEvent.DevEvStruct)Header.DeviceEvents[i];
                    // Times are taken relative to the time baseline of each event's first channel,
                    // so ChanID must be non-null with at least one entry. This pass finds the
                    // event of type eType with the smallest relative time and returns its raw
                    // SampTime in TimeToMoveOn.
                    if ( dev.DevEvType == eType && dev.SampTime - (double)Data.BaseLine[CP( dev.ChanID[ 0 ], 0 )] < minTimeSetZeroPnt )
                    {
                        firstEventTime=dev.SampTime;
                        minTimeSetZeroPnt = dev.SampTime - (double)Data.BaseLine[CP( dev.ChanID[ 0 ], 0 )];
                    }   
                }
                TimeToMoveOn = firstEventTime;
                double i_min = minTimeSetZeroPnt;
                for ( int i = 0; i < Header.DeviceEvents.Count; i++ )
                {
                    DeviceEvent.DevEvStruct dev = (DeviceEvent.DevEvStruct)Header.DeviceEvents[i];
                    // This pass walks the list in order and takes each event whose relative time
                    // exceeds the last taken one by more than 0.5, starting from the minimum; e.g.
                    // relative times 10, 20, 15 take 20 and then skip 15.
                    if ( dev.DevEvType == eType && dev.SampTime - (double)Data.BaseLine[CP( dev.ChanID[ 0 ], 0 )] > i_min + 0.5)
                    {
                        EventToMove = dev;
                        i_min = dev.SampTime - (double)Data.BaseLine[CP( dev.ChanID[ 0 ], 0 )];
                    }
                }
            }
            return EventToMove.SampTime == 0?false:true;
        }
        #endregion
        /// <summary>
        /// Vkládání kanálu zpracovaného hloubkoměrem
        /// </summary>
        #region extended data settings
        public int AddChannel(ArrayList sampVals, String chName, int detectionSpot, String detectionSpotID)
        {
            // The default prefix numbers the new channel by the new count, e.g. a fifth channel
            // named A becomes 05. A.
            return this.AddChannel(sampVals, chName, detectionSpot, detectionSpotID, "{0:00}. ");
        }
        public int AddChannel(ArrayList sampVals, String chName, int detectionSpot, String detectionSpotID, String formatString)
        {
            lock (lObject)
            {
                // sampVals holds one ArrayList per parameter, time first; its count must equal
                // ParCount.
                int newSampCount = sampVals.Count;
                if (Header.ParCount == 0)
                {
                    // On an empty store, Init sets up one channel with time plus one parameter, so
                    // ParCount becomes 2, and the per-channel entries are removed again so the
                    // channel added below is the first; Init also raises its own notification.
                    this.Init(new[] { chName, },new[] { "Parameter " + chName },new[] { "" });
                    Header.ChanCount--;
                    Header.ChanNames.Clear();
                    Header.ChanNotes.Clear();
                    Header.ChanTags.Clear();

                    Header.ChanColors.Clear();
                    Header.ChanDetectionSpot.Clear();
                    Header.ChanDetectionSpotID.Clear();

                    Data.ChanIsReference.Clear();
                    Data.refChannelAssignment.Clear();
                    Data.ChanIsControl.Clear();
                    Data.ctrlChannelAssignment.Clear();
                    Data.ChanIsVirtual.Clear();
                    Data.virtChannelAssignment.Clear();
                    Data.SampVals.Clear();
                    Data.BaseLine.Clear();
                    Data.MultiFactor.Clear();
                }

                // A mismatched parameter count is traced and -1 returned with nothing added.
                if (this.Head.ParCount != newSampCount)
                {
                    Trace.TraceError("Error /;lsad890/ in AddChannel : givent count of parameters are not equal to assay");
                    return -1;
                }

                Header.ChanCount++;
                // An empty formatString gives no prefix, which ApplyConstantNew and
                // ApplyChannelNew use for their derived channels.
                String newKanName = String.Format(formatString, Header.ChanCount);

                Header.ChanNames.Add(newKanName + chName);
                Header.ChanNotes.Add(null);
                Header.ChanTags.Add(null);

                Header.ChanColors.Add(GetNextColor());
                Header.ChanDetectionSpot.Add(detectionSpot);
                Header.ChanDetectionSpotID.Add(detectionSpotID);

                Data.ChanIsReference.Add(false);
                Data.refChannelAssignment.Add(-1);
                Data.ChanIsControl.Add(false);
                Data.ctrlChannelAssignment.Add(-1);
                Data.ChanIsVirtual.Add(false);

                ChannelVirtualStructure vis = default(ChannelVirtualStructure);
                vis.Ch1 = -1;
                vis.Ch2 = -1;
                vis.OperationCode = -1;
                Data.virtChannelAssignment.Add(vis);

                for (int i = 0; i < Head.ParCount; i++)
                {
                    // The caller's per-parameter lists are stored as they are, not copied, so
                    // later changes to them change the channel.
                    Data.SampVals.Add(sampVals[i]);
                    Data.BaseLine.Add(0.0);
                    Data.MultiFactor.Add(1.0);
                }

                // Adds default plot entries without ini lookups and drops the cache, whose size
                // depends on ChanCount.
                CheckPlotSetting(false);
                initCalcVals();
            }
            // Index of the new channel, the last position.
            return Head.ChanCount - 1;
        }
        public void RemoveChannel(Int32 Channel)
        {
            // Raises ChangeChannel afterwards.
            this.RemoveChannel(Channel, true);
        }
        /// <summary>
        /// Odstraňuje kanál
        /// </summary>
        /// <param name="Channel">Index kanálu</param>
        public void RemoveChannel(Int32 Channel, Boolean Update)
        {
            lock (lObject)
            {
                // Flat entries are removed from the last parameter down, so the indexes still to
                // remove do not shift; e.g. with ParCount 3, channel 1 loses indexes 5, 4 and 3.
                // Each removal builds a new list.
                for (int i = Header.ParCount - 1; i >= 0; i--)
                {
                    int index = CP(Channel, i);
                    Data.SampVals = GetAlistRemove(Data.SampVals, index);
                    Data.BaseLine = GetAlistRemove(Data.BaseLine, index);
                    Data.MultiFactor = GetAlistRemove(Data.MultiFactor, index);
                }
            
                Data.ChanIsReference = GetAlistRemove(Data.ChanIsReference, Channel);
                Data.refChannelAssignment = GetAlistRemove(Data.refChannelAssignment, Channel);
                Data.ChanIsControl = GetAlistRemove(Data.ChanIsControl, Channel);
                Data.ctrlChannelAssignment = GetAlistRemove(Data.ctrlChannelAssignment, Channel);
                Data.ChanIsVirtual = GetAlistRemove(Data.ChanIsVirtual, Channel);
                Data.virtChannelAssignment = GetAlistRemove(Data.virtChannelAssignment, Channel);
               
                Header.ChanNames = GetAlistRemove(Header.ChanNames, Channel);
                Header.ChanNotes = GetAlistRemove(Header.ChanNotes, Channel);
                Header.ChanTags = GetAlistRemove(Header.ChanTags, Channel);
                Header.ChanColors = GetAlistRemove(Header.ChanColors, Channel);
                if (Header.ChanDetectionSpot != null) Header.ChanDetectionSpot = GetAlistRemove(Header.ChanDetectionSpot, Channel);
                if (Header.ChanDetectionSpotID != null) Header.ChanDetectionSpotID = GetAlistRemove(Header.ChanDetectionSpotID, Channel);
                // ChanCount drops before the event channels are remapped, so the remap discards
                // IDs past the new count.
                Header.ChanCount--;

                //De-selektuje události na daném kanálu 
                for (int x = 0; x < Header.DeviceEvents.Count; x++)
                {
                    DeviceEvent.DevEvStruct ev = (DeviceEvent.DevEvStruct)Header.DeviceEvents[x];
                    if (ev.ChanID != null)
                    {
                        ArrayList newChanIDs = new ArrayList();
                        // Channel IDs below the removed one stay, higher ones move down by one and
                        // the removed one is dropped; e.g. removing 1 from {0, 1, 3} with 3
                        // channels left gives {0, 2}.
                        for (int y = 0; y < ev.ChanID.Length; y++)
                            if (ev.ChanID[y] < Channel) newChanIDs.Add(ev.ChanID[y]);
                            else if (ev.ChanID[y] > Channel && ev.ChanID[y] - 1 < Header.ChanCount) newChanIDs.Add(ev.ChanID[y] - 1);
                        ev.ChanID = new Int32[newChanIDs.Count];
                        newChanIDs.CopyTo(ev.ChanID);
                        Header.DeviceEvents[x] = ev;
                    }
                }
                
                // Cache and plot entries are rebuilt for the smaller channel count.
                initCalcVals();
                CheckPlotSetting(false);
            }
            // The data cursor moves back onto the last remaining channel when it pointed past it.
            if (dataCursorChannel > Header.ChanCount - 1) dataCursorChannel = Header.ChanCount - 1;
            
            // Selected channels are remapped like event channels and written back through
            // DataSettingCriteria, whose setter invalidates the cache and saves the event filter
            // when the value differs.
            DataSettingStructure dss = this.DataSettingCriteria;
            if (dss.selChannels != null)
            {
                ArrayList sC = new ArrayList();
                for (int i = 0; i < dss.selChannels.Count; i++)
                    if ((int)dss.selChannels[i] < Channel) sC.Add(dss.selChannels[i]);
                    else if ((int)dss.selChannels[i] > Channel && (int)dss.selChannels[i] - 1 < Header.ChanCount) sC.Add((int)dss.selChannels[i] - 1);
                dss.selChannels = sC;
                this.DataSettingCriteria = dss;
            }

            if (Update) raiseEdataChanged(DataChangeType.ChangeChannel);
        }
        public static ArrayList GetAlistRemove(ArrayList aList, int removeIndex)
        {
            // Builds a new list without the given position; an index outside the list gives an
            // unchanged copy.
            ArrayList result = new ArrayList();
            for (int i = 0; i < aList.Count; i++) if (i != removeIndex) result.Add(aList[i]);
            return result;
        }
        #endregion
        #region LowerCounts
        public void SetAssayData(AssayAllData aData)
        {
            // Both parts are replaced under the lock; CheckAssayData then completes missing lists,
            // removes virtual channels and rebuilds flags, events and plot entries.
            lock(lObject){
                Header = aData.Header;
                Data = aData.Data;                
            }
            this.CheckAssayData(null);//insert injections
        }
        #endregion
        #region Load/Save
        #region Load
        public bool Load(String fName)
        {
            return this.Load(fName, ref this.Data, ref this.Header);
        }
        public bool Load(String fName, ref AssayValues targetData, ref AssayHeader targetHeader)
        {
            // Up to three attempts on the same file, stopping at the first success: the current
            // hashed layout, then a plain AssayAllData, then the older AssayData. Each formatter
            // uses StorBinder to limit the types a file may name.
            Boolean functionReturnValue = false;


            IFormatter formatter = new BinaryFormatter();
            formatter.Binder = new StorBinder();
            try
            {
                using (FileStream ss = new FileStream(fName, FileMode.Open, FileAccess.Read, FileShare.None))
                {
                AssayAllDataHash tmpData = (AssayAllDataHash)formatter.Deserialize(ss); //AssayAllData.Extension
                functionReturnValue = true;
                StringComparer comparer = StringComparer.OrdinalIgnoreCase;
                // The stored checksum is compared with one recomputed from the loaded data; on
                // mismatch, and only while the integrity-check setting is on (default true), the
                // user decides, and any answer other than Yes leaves this attempt unsuccessful.
                if (comparer.Compare(this.getCheckSum(tmpData.AllData, CHECK_START_POS), tmpData.HashCode) != 0)
                    if (AppSettings.gSet.GBol("application", "Check integrity of datafile", true))
                        if ( MessageBoxAdvanced.Show(0, "The file " + fName + " may be corrupted - do you want to continue loading it ?",
                                              "Corupted file", 0x40034 ) != (int)DialogResult.Yes) functionReturnValue = false;

                if (functionReturnValue)
                {
                    lock (lObject)
                    {
                        Header = tmpData.AllData.Header;
                        Data = tmpData.AllData.Data;
                    }
                    // CheckAssayData runs here without a file name and again at the end with it;
                    // the second run fills the experiment name and date from the file.
                    CheckAssayData(null);//insert injections
                    Trace.TraceInformation("File {0}, version {1},\n loaded succesfuly into new structure AssayAllData", fName, Header.Version);
                    // Files without header events keep them in the values part; they are moved so
                    // the rest of the code finds them in Header.DeviceEvents.
                    if (Header.DeviceEvents == null) //<20090325
                    {
                        Header.DeviceEvents = Data.DeviceEvents;
                        Trace.TraceInformation("DeviceEvents moved from Data-part into Head-part, ", fName);
                    }
                    functionReturnValue = true;
                }
                ss.Close();
                ss.Dispose();
                }
            }
            catch (Exception e1)
            {
                // Any exception, including a failed cast when the file holds another layout, only
                // moves on to the next attempt.
                functionReturnValue = false;
                Trace.TraceError("Error /kep22ln68/ by loading the file {0} into the last structure : {1}", fName, e1.Message);
            }
            if (!functionReturnValue)
            {
                formatter = new BinaryFormatter();
                formatter.Binder = new StorBinder();
                try
                {
                    using (FileStream ss = new FileStream(fName, FileMode.Open, FileAccess.Read, FileShare.None))
                    {
                        // SetAssayData replaces Header and Data and runs CheckAssayData.
                        this.SetAssayData((AssayAllData)formatter.Deserialize(ss));
                        Trace.TraceInformation("File {0}, version {1},\n loaded succesfuly into new structure AssayAllData", fName, Header.Version);
                        if (Header.DeviceEvents == null) //<20090325
                        {
                            Header.DeviceEvents = Data.DeviceEvents;
                            Trace.TraceInformation("DeviceEvents moved from Data-part into Head-part, ", fName);
                        }
                        functionReturnValue = true;
                        ss.Close();
                        ss.Dispose();                        
                    }
                }
                catch(Exception e2){
                    functionReturnValue = false;
                    Trace.TraceError("Error /kepaln68/ by loading the file {0} into the new structure : {1}", fName, e2.Message);
                }
            }
            if (!functionReturnValue)
            {
                AssayData aData = new AssayData();
                formatter = new BinaryFormatter();
                formatter.Binder = new StorBinder();
                try {
                    using (FileStream ss = new FileStream(fName, FileMode.Open, FileAccess.Read, FileShare.None))
                    {
                        // The older layout has no notes, colors, plot settings or other later
                        // fields; CheckAssayData at the end creates the missing lists.
                        lock (lObject) { aData = (AssayData)formatter.Deserialize(ss); }

                        // Set new properties
                        Header.Version = aData.Version;
                        Header.DateTime = aData.DateTime;

                        Header.ChanCount = aData.ChanCount;
                        Header.ChanNames = aData.ChanNames;
                        Header.ParCount = aData.ParCount;
                        Header.ParNames = aData.ParNames;
                        Header.ParUnits = aData.ParUnits;

                        Header.DeviceEvents = aData.DeviceEvents;

                        Data.SampVals = aData.SampVals;
                        Data.BaseLine = aData.BaseLine;
                        Data.MultiFactor = aData.MultiFactor;
                        Data.refChannelAssignment = aData.refChannelAssignment;
                        Data.ChanIsReference = aData.ChanIsReference;

                        Trace.TraceInformation("File {0}, version {1},\n loaded succesfuly into old structure AssayData", fName, Header.Version);
                        functionReturnValue = true;
                        ss.Close();
                        ss.Dispose();
                    }
                }
                catch (Exception e3) {
                    functionReturnValue = false;
                    Trace.TraceError("Error /kepaln68/ by loading the file {0} into the old structure : {1}", fName, e3.Message);
                }
            }
            if (functionReturnValue)
            {
                // Runs only after a successful attempt, then raises Clear.
                this.CheckAssayData(fName);
                raiseEdataChanged(DataChangeType.Clear);
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Completes a loaded or assigned assay: creates any list the data lack with per-channel
        /// defaults, removes stored virtual channels, resets control and virtual assignments, and
        /// rebuilds the cache, flags, events and plot entries.
        /// </summary>
        public void CheckAssayData(String fName)
        {
            // With a file name, a missing experiment name becomes the file name and a default date
            // becomes the file's creation time.
            if (fName != null)
            {
                if (Header.Experiment == null) Header.Experiment = fName;
                if (Header.DateTime == new DateTime()){
                    if (File.Exists(fName)){
                        FileInfo f = new FileInfo(fName);
                        Header.DateTime = f.CreationTime; 
                    }
                }
            }
            // Missing user and computer IDs get placeholder texts; the computer ID is filled only
            // when no lab book stream is present.
            if (Header.LabBookStream==null)  
                if (Header.ComputerID == null) Header.ComputerID = "Unknown computer";
            if (Header.UserID == null) Header.UserID = "Unknown user";

            if (Header.ChanTags == null)
            {
                this.Header.ChanTags = new ArrayList();
                for ( int i = 0; i < Header.ChanCount; i++) Head.ChanTags.Add(null);
            }
            // Stored virtual channels are removed from the back so the indexes still to check stay
            // valid.
            if(Data.ChanIsVirtual != null){
                ArrayList chV = (ArrayList)this.Data.ChanIsVirtual;
                for (int i = chV.Count - 1; i >= 0; i--) {
                    if ((Boolean)chV[i]) RemoveChannel(i);
                }
            }
            if (Header.ChanNotes == null)
            {
                this.Header.ChanNotes = new ArrayList();
                for (int i = 0; i < Header.ChanCount; i++) Head.ChanNotes.Add(null);
            }
            if (Data.ctrlChannelAssignment == null)
            {
                Data.ctrlChannelAssignment = new ArrayList();
                for (int i = 0; i < Header.ChanCount; i++) Data.ctrlChannelAssignment.Add(-1);
            }
            
            // Control assignments and flags are reset for every channel, so after this no control
            // pairs exist and RebuildFlagsCtrlRef below creates no virtual channels.
            for (int i = 0; i < Header.ChanCount; i++) this.Data.ctrlChannelAssignment[i] = -1;
            if (Data.ChanIsControl == null)
            {
                Data.ChanIsControl = new ArrayList();
                for (int i = 0; i < Header.ChanCount; i++) Data.ChanIsControl.Add(false);
            }
            for (int i = 0; i < Header.ChanCount; i++) this.Data.ChanIsControl[i] = false;
            if (Header.ChanColors == null)
            {
                this.Header.ChanColors = new ArrayList();
                for (int i = 0; i < Header.ChanCount; i++) Head.ChanColors.Add(this.GetNextColor());
            }

            if (Data.virtChannelAssignment == null)
            {
                Data.virtChannelAssignment = new ArrayList();
                for (int i = 0; i < Header.ChanCount; i++)
                {
                    ChannelVirtualStructure vis = default(ChannelVirtualStructure);
                    vis.Ch1 = -1;
                    vis.Ch2 = -1;
                    vis.OperationCode = -1;
                    Data.virtChannelAssignment.Add(vis);
                }

            }
            // Virtual assignments and flags are reset for all channels in the same way.
            for (int i = 0; i < Header.ChanCount; i++)
            {
                ChannelVirtualStructure vis = default(ChannelVirtualStructure);
                vis.Ch1 = -1;
                vis.Ch2 = -1;
                vis.OperationCode = -1;
                Data.virtChannelAssignment[i] = vis;
            }
            if (Data.ChanIsVirtual == null)
            {
                Data.ChanIsVirtual = new ArrayList();
                for (int i = 0; i < Header.ChanCount; i++) Data.ChanIsVirtual.Add(false);
            }
            for (int i = 0; i < Header.ChanCount; i++)
            {
                Data.ChanIsVirtual[i] = false;
            }
            // Data without parameter settings get them built from ParNames and ParUnits, in order.
            if (Header.ParamCriteria == null)
            {
                this.Header.ParamCriteria = new ArrayList();
                for (int i = 0; i < Header.ParCount; i++)
                {
                    ParameterSettingStructure ps = this.getNextParameterSetting((String)Header.ParNames[i], (String)Header.ParUnits[i]);
                    Header.ParamCriteria.Add(ps);
                }
            }
            // Set Plot setting
            if (Header.PlotCriteria == null)
            {
                Header.PlotCriteria = new ArrayList();
            }
            // Graph settings come from the application settings, not from the data.
            graphSettingCriteria = this.getGraphSetting();
            if (Header.MetaInformation == null) Header.MetaInformation = new Hashtable();

            // Data without detection-spot IDs get spots numbered 1 to ChanCount and the channel
            // names as IDs.
            if (Header.ChanDetectionSpotID == null)
            {
                // Assigning of 1 to n
                Header.ChanDetectionSpot = new ArrayList();
                Header.ChanDetectionSpotID = new ArrayList();
                for (int i = 0; i < this.ChanCount; i++)
                {
                    Header.ChanDetectionSpot.Add(i + 1);
                    Header.ChanDetectionSpotID.Add(Header.ChanNames[i]);// backward comp adaption for 20091130 (can be used by coment)
                }
            }
            if (Header.KineticResults == null)
            {
                Header.KineticResults = new ArrayList();
            }
            // Final pass: the cache is sized, flags are rebuilt, duplicate and inconsistent events
            // are cleaned and sorted, and plot entries are completed with ini lookups.
            initCalcVals();
            RebuildFlagsCtrlRef();
            CheckEventsDoubles();
            CheckEvents();
            CheckPlotSetting(true);
            this.CheckMetaInformationAll();
        }
        private void CheckEventsDoubles()
        {
            // Removes one of two neighbours with the same type, equal SampTime and ChanID
            // comparing equal with ==, which for arrays means the same instance, then resets the
            // counter and scans again; only adjacent duplicates are found.
            for (int i = 0; i < Header.DeviceEvents.Count - 1; i++)
            {
                DeviceEvent.DevEvStruct de = (DeviceEvent.DevEvStruct)Header.DeviceEvents[i];
                if (de.DevEvType == ((DeviceEvent.DevEvStruct)Header.DeviceEvents[i + 1]).DevEvType &&
                    Math.Abs(de.SampTime - ((DeviceEvent.DevEvStruct)Header.DeviceEvents[i + 1]).SampTime) == 0 &&
                    de.ChanID == ((DeviceEvent.DevEvStruct)Header.DeviceEvents[i + 1]).ChanID)
                {
                    Trace.TraceInformation("Event {0} on time={1} was dobled, one instance removed",
                           de.DevEvType.ToString(),
                           de.SampTime.ToString());
                    Header.DeviceEvents.Remove(de);
                    i = 0;
                }
            }
        }
        private void CheckEvents()
        {
            // Events without a real time get one computed from the header time plus SampTime, e.g.
            // SampTime 12.345 adds 12 seconds and 345 milliseconds; events with a real time are
            // only checked.
            DateTime expHead = Head.DateTime;
            for (int i = 0; i < Header.DeviceEvents.Count - 1; i++)
            {
                DeviceEvent.DevEvStruct de = (DeviceEvent.DevEvStruct)Header.DeviceEvents[i];
                if (de.RealTime == new DateTime())
                {
                    DateTime eT = expHead + new System.TimeSpan(0, 0, 0, (Int32)de.SampTime, (Int32)(1000 * (de.SampTime - (Int32)de.SampTime) ));
                    String eTs = eT.ToString("r", System.Globalization.CultureInfo.CreateSpecificCulture("de-DE"));
                    de.RealTime = eT;
                    Header.DeviceEvents[i] = de;
                    Trace.TraceInformation("Event {0} : SapleTime={1}[sec], RealTime={2}, computed",
                        de.DevEvType.ToString(), de.SampTime.ToString(), eTs); 
                }
                else
                {
                    DateTime eT =   de.RealTime;
                    String eTs = eT.ToString("r", System.Globalization.CultureInfo.CreateSpecificCulture("de-DE"));
                    // Drift is SampTime minus the seconds between the event's real time and the
                    // header time, truncated to whole seconds; e.g. SampTime 100 at 103.5 seconds
                    // after start gives -3, which exceeds 2 and is traced.
                    Int32 shiftError = (Int32)(de.SampTime - (eT-Head.DateTime).TotalSeconds); 
                    if (Math.Abs(shiftError) > 2) { 
                    Trace.TraceInformation("Event {0} : SapleTime={1}[sec], RealTime={2}, ShiftError_to_ExperimetStart={3}[sec]",
                        de.DevEvType.ToString(), de.SampTime.ToString(), eTs, shiftError.ToString());
                    }
                }
                // A channel number beyond ChanCount clears both ChanID and ParID, a parameter
                // number beyond ParCount clears only ParID; the filters above treat null lists as
                // all channels or parameters.
                Boolean haveChanndelsCheck = false;
                Boolean haveFigureCount = false;
                if (de.ChanID != null)
                    foreach (int chNr in de.ChanID)
                    {
                        if (chNr >= Head.ChanCount)
                        {
                            haveChanndelsCheck = true;
                            Trace.TraceError("Error /jaiso33o/ in datafile : DeviceEvent {0} has invalid channelnumber {1} -> to AllChannelsEvent",
                                            DeviceEvent.getEventString(de, DevEvStrig.Everything), chNr);
                        };
                    }
                if (de.ParID != null)
                    foreach (int parNr in de.ParID)
                    {
                        if (parNr >= Head.ParCount)
                        {
                            haveFigureCount = true;
                            Trace.TraceError("Error /jsio33o/ in datafile : DeviceEvent {0} has invalid parameternumber {1} -> to AllChannelsEvent",
                                                DeviceEvent.getEventString(de, DevEvStrig.Everything), parNr);
                        };
                    }
                if (haveChanndelsCheck) de.ChanID = null; // close isAllChannels
                if (haveFigureCount || haveChanndelsCheck)
                {
                    de.ParID = null; // close isAllPars or closechannels
                    Header.DeviceEvents[i] = de;
                }
                haveChanndelsCheck = false;
                // Control-channel lists that name a missing channel or differ in length from
                // ChanID are cleared.
                if (de.CtrlID != null)
                    foreach (int chNr in de.CtrlID)
                    {
                        if (chNr >= Head.ChanCount)
                        {
                            haveChanndelsCheck = true;
                            Trace.TraceError("Error /kskslsd33/ in datafile : DeviceEvent {0} has invalid controlchannel-number {1} -> reset",
                                               DeviceEvent.getEventString(de, DevEvStrig.Everything), chNr);
                        };
                    }
                if(de.CtrlID!=null && de.ChanID!=null)
                    if (de.CtrlID.Length != de.ChanID.Length)        
                    {
                        haveChanndelsCheck = true;
                            Trace.TraceError("Error /kajs872l/ in datafile : DeviceEvent {0} has invalid cound of controlcahnnels -> reset",
                                               DeviceEvent.getEventString(de, DevEvStrig.Everything) );
                    }
                if (haveChanndelsCheck) 
                {
                    de.CtrlID = null; // close isAllChannels
                    Header.DeviceEvents[i] = de;
                }
            }
            SortDevEvents();
        }
        #endregion

        #region Save
        public Boolean SaveBinaryFile(String fName)
        {
            Boolean result = true;
            // The current VERSION is stamped into the header before saving.
            Header.Version = VERSION;
            IFormatter formatter = new BinaryFormatter();
            // The file is created before the try block, so a failure to open it reaches the caller
            // as an exception instead of the message box.
            Stream ss = new FileStream(fName, FileMode.Create, FileAccess.Write, FileShare.None);
            try
            {
                // Serialized under lObject, the lock AddSample also takes; the checksum is
                // computed inside GetAssayAllDataHash from the same data.
                lock (lObject) { formatter.Serialize(ss, this.GetAssayAllDataHash()); }
                Trace.TraceInformation("Data saved in binary SDF-format into the file {0}", fName);
            }
            catch (Exception e)
            {
                result = false;
                Trace.TraceError("Error /kjdlxcjk4/ by binary-saving into file {0}: {1}", fName, e.Message);
                MessageBox.Show(e.Message, "Error :",MessageBoxButtons.OK,MessageBoxIcon.Hand);
            }
            ss.Close();
            ss.Dispose();
            return result;
        }
        #endregion
    #endregion

        #region Various auxiliary methods
        private AssayAllDataHash GetAssayAllDataHash()
        {
            // The checksum covers the AllData stored next to it, so Load can recompute it from
            // what it reads.
            AssayAllDataHash tmpData = new AssayAllDataHash();
            tmpData.AllData = this.GetAssayAllData();
            tmpData.HashCode = this.getCheckSum(tmpData.AllData, CHECK_START_POS);
            return tmpData;
        }
        private string getCheckSum(AssayAllData aData, long startPossition)
        {
            // Serializes the data together with SALT into memory and returns the byte sum as a
            // decimal string, which Load compares case-insensitively with the stored one.
            IFormatter formatter = new BinaryFormatter();
            MemoryStream memStream = new MemoryStream();
            AssayAllDataSalt saltData = new AssayAllDataSalt();
            saltData.AllData = aData;
            saltData.Salt = SALT;
            formatter.Serialize(memStream, saltData);
            ulong cS = this.getCheckSum(memStream, startPossition);
            memStream.Dispose();
            return cS.ToString();
        }
        private ulong getCheckSum(MemoryStream memStream, long startPossition)
        {
            ulong cS = 0;
            // Adds each byte value from the start while the position is below the last index, so
            // the final byte is left out; e.g. bytes 1, 2, 3 sum to 3.
            memStream.Position = 0;
            long eosPosition = memStream.Length - 1;
            while (memStream.Position < eosPosition) cS += (ulong)memStream.ReadByte();
            return cS;
        }
        #endregion
        #region Work with data (arithmetics)

        public void ApplyConstant(int Channel, double OperandValue, ArithmeticOperation OperationArt)
        {
            // Changes every measured parameter of the channel in place, time excluded; e.g.
            // AddValue 0.5 turns 1.0 into 1.5. Dividing by zero gives infinities or NaN, as double
            // arithmetic does.
            for (int par = 1; par < Header.ParCount; par++)
            {
                int cp = CP(Channel, par);
                ArrayList samp = (ArrayList)Data.SampVals[cp];
                int Count = samp.Count;
                switch (OperationArt)
                {
                    case ArithmeticOperation.AddValue:
                        for (int ind = 0; ind < Count; ind++) samp[ind] = ((Double)samp[ind]) + OperandValue;
                        break;
                    case ArithmeticOperation.SubstractValue:
                        for (int ind = 0; ind < Count; ind++) samp[ind] = ((Double)samp[ind]) - OperandValue;
                        break;
                    case ArithmeticOperation.MultiplyValue:
                        for (int ind = 0; ind < Count; ind++) samp[ind] = ((Double)samp[ind]) * OperandValue;
                        break;
                    case ArithmeticOperation.DivideValue:
                        for (int ind = 0; ind < Count; ind++) samp[ind] = ((Double)samp[ind]) / OperandValue;
                        break;
                }
            }
            // Only this channel's cache is marked stale.
            validateCalcData(Channel, false);
            this.raiseEdataChanged(DataChangeType.ZeroData);
        }
        public void ApplyConstantNew(int Channel, double OperandValue, ArithmeticOperation OperationArt)
        {
            // Instead of changing the channel, builds a copy (time list copied, parameters
            // computed) and appends it as a new channel named with a trailing !.
            ArrayList sampVals = new ArrayList();
            sampVals.Add(new ArrayList((ArrayList)Data.SampVals[CP(Channel, 0)]));
            for (int par = 1; par < Header.ParCount; par++)
            {
                int cp = CP(Channel, par);
                ArrayList sampOld = (ArrayList)Data.SampVals[cp];
                ArrayList sampNew = new ArrayList();
                int Count = sampOld.Count;
                switch (OperationArt)
                {
                    case ArithmeticOperation.AddValue:
                        for (int ind = 0; ind < Count; ind++) sampNew.Add(((Double)sampOld[ind]) + OperandValue);
                        break;
                    case ArithmeticOperation.SubstractValue:
                        for (int ind = 0; ind < Count; ind++) sampNew.Add(((Double)sampOld[ind]) - OperandValue);
                        break;
                    case ArithmeticOperation.MultiplyValue:
                        for (int ind = 0; ind < Count; ind++) sampNew.Add(((Double)sampOld[ind]) * OperandValue);
                        break;
                    case ArithmeticOperation.DivideValue:
                        for (int ind = 0; ind < Count; ind++) sampNew.Add(((Double)sampOld[ind]) / OperandValue);
                        break;
                }
                sampVals.Add(sampNew);
            }
            // Events on the source channel are extended to the new channel before it exists;
            // this.ChanCount here equals the index AddChannel will give it.
            for (int i = 0; i < Header.DeviceEvents.Count; i++)
            {
                DeviceEvent.DevEvStruct dsE = (DeviceEvent.DevEvStruct)Header.DeviceEvents[i];
                DeviceEvent.ExplicitChannels(ref dsE, Header.ChanCount);
                if (dsE.ChanID.Contains(Channel))
                {
                    dsE.ChanID = dsE.ChanID.Concat(new[] { this.ChanCount }).ToArray();
                    Header.DeviceEvents[i] = dsE;
                }
            }
            AddChannel(sampVals,
                getChannelName(Channel) + "!",
                (int)Header.ChanDetectionSpot[Channel],
                (String)Header.ChanDetectionSpotID[Channel],""// here are inserted double quotation marks - deleting of number index on channels
                );

            // The new channel is added to the selection and the settings are written back through
            // the property.
            DataSettingStructure dataSettingCriterial = this.DataSettingCriteria;
            dataSettingCriterial.selChannels.Add(this.ChanCount - 1);
            this.DataSettingCriteria = dataSettingCriterial;

            this.raiseEdataChanged(DataChangeType.Init);
        }
        /// <summary>
        /// Aplikuje požadovanou operaci na dva parametry v jednom kanálu
        /// </summary>
        /// <param name="Channel1">Kanál s operandem A</param>
        /// <param name="Channel2">Kanál s operandem B</param>
        /// <param name="OperationArt">Typ operace</param>
        public void ApplyChannel(int Channel1, int Channel2, ArithmeticOperation OperationArt, PgBarIncDelegate PgBarIncCall)
        {
            // Only the time range covered by both channels is processed, measured in Channel1's
            // sample indexes; nothing happens when that range is empty.
            int indxToStart = this.getTimeIndexFirst(Channel1, Channel2);// Channel1 is channel to Adding !! so don't swap
            int indxToEnd = this.getTimeIndexLast(Channel1, Channel2);
            if (indxToEnd <= indxToStart) return;
            // Channel1's stored samples change in place: at each index, Channel2's scaled value
            // interpolated at Channel1's scaled time is added or subtracted, for every measured
            // parameter; the callback runs once per sample and parameter.
            for (int par = 1; par < Header.ParCount; par++)
            {
                int cp = CP(Channel1, par);
                ArrayList sampOld = (ArrayList)Data.SampVals[cp];
                Double timeAct;
                Double valAprox;
                switch (OperationArt)
                {
                    case ArithmeticOperation.AddPlot:
                        for (int ind = indxToStart; ind < indxToEnd; ind++)
                        {
                            timeAct = this.getScaledValue(Channel1, 0, ind);
                            valAprox = this.getAproxValue(timeAct, Channel2, par);
                            sampOld[ind] = ((Double)sampOld[ind]) + valAprox;
                            PgBarIncCall();
                        }
                        break;
                    case ArithmeticOperation.SubstractPlot:
                        for (int ind = indxToStart; ind < indxToEnd; ind++)
                        {
                            timeAct = this.getScaledValue(Channel1, 0, ind);
                            valAprox = this.getAproxValue(timeAct, Channel2, par);
                            sampOld[ind] = ((Double)sampOld[ind]) - valAprox;
                            PgBarIncCall();
                        }
                        break;
                }
            }
            // The altered channel is renamed with a trailing !, which raises ChangeChannel.
            this.setChannelName(Channel1, getChannelName(Channel1) + "!");
            validateCalcData(Channel1, false);
            this.raiseEdataChanged(DataChangeType.Init);
        }
        public void ApplyChannelNew(int Channel1, int Channel2, ArithmeticOperation OperationArt, PgBarIncDelegate PgBarIncCall)
        {
            // Same computation as ApplyChannel, but Channel1's time slice and the results go into
            // a new channel; as there, the end index itself is excluded.
            ArrayList sampVals = new ArrayList();//Data for new channel
            int indxToStart = this.getTimeIndexFirst(Channel1, Channel2);// Channel1 is channel to Adding !! so don't swap
            int indxToEnd = this.getTimeIndexLast(Channel1, Channel2);
            if (indxToEnd <= indxToStart) return;
            ArrayList timeVals = new ArrayList();
            int cpTime = this.CP(Channel1, 0);
            for (int ind = indxToStart; ind < indxToEnd; ind++) timeVals.Add(((ArrayList)(Data.SampVals[cpTime]))[ind]);
            sampVals.Add(timeVals);
            for (int par = 1; par < Header.ParCount; par++)
            {
                ArrayList smpsAdd = new ArrayList();
                int cp = CP(Channel1, par);
                ArrayList sampOld = (ArrayList)Data.SampVals[cp];
                Double timeAct;
                Double valAprox;
                switch (OperationArt)
                {
                    case ArithmeticOperation.AddPlot:
                        for (int ind = indxToStart; ind < indxToEnd; ind++)
                        {
                            timeAct = this.getScaledValue(Channel1, 0, ind);
                            valAprox = this.getAproxValue(timeAct, Channel2, par);
                            smpsAdd.Add(((Double)sampOld[ind]) + valAprox);
                            PgBarIncCall();
                        }
                        break;
                    case ArithmeticOperation.SubstractPlot:
                        for (int ind = indxToStart; ind < indxToEnd; ind++)
                        {
                            timeAct = this.getScaledValue(Channel1, 0, ind);
                            valAprox = this.getAproxValue(timeAct, Channel2, par);
                            smpsAdd.Add(((Double)sampOld[ind]) - valAprox);
                            PgBarIncCall();
                        }
                        break;
                }
                sampVals.Add(smpsAdd);
            }
            AddChannel(sampVals,
                getChannelName(Channel1) + "!",
                getChannelDetectionSpot(Channel1),
                getChannelDetectionSpotID(Channel1),
                ""// here are inserted double quotation marks - deleting of number index on channels
                );
            // Events are extended after AddChannel, so the new channel's index is ChanCount - 1.
            for (int i = 0; i < Header.DeviceEvents.Count; i++)
            {
                DeviceEvent.DevEvStruct dsE = (DeviceEvent.DevEvStruct)Header.DeviceEvents[i];
                DeviceEvent.ExplicitChannels(ref dsE, Header.ChanCount);
                if (dsE.ChanID.Contains(Channel1))
                {
                    dsE.ChanID = dsE.ChanID.Concat(new[] { this.ChanCount - 1 }).ToArray();
                    Header.DeviceEvents[i] = dsE;
                }
            }

            DataSettingStructure dataSettingCriterial = this.DataSettingCriteria;
            dataSettingCriterial.selChannels.Add(this.ChanCount - 1);
            this.DataSettingCriteria = dataSettingCriterial;
            this.raiseEdataChanged(DataChangeType.Init);
        }
        private int getTimeIndexFirst(int Channel1, int Channel2)
        {
            // Start index: the later of the two first times, located in Channel1.
            Double TimeFirst_ch1 = this.getScaledValue(Channel1, 0, 0);
            Double TimeFirst_ch2 = this.getScaledValue(Channel2, 0, 0);
            Double TimeFirst = Math.Max(TimeFirst_ch1, TimeFirst_ch2);
            return this.getTimeIndex(TimeFirst, Channel1);
        }
        private int getTimeIndexLast(int Channel1, int Channel2)
        {
            // End index: the earlier of the two last times, located in Channel1.
            Int32 SampCount1 = ((ArrayList)Data.SampVals[CP(Channel1, 0)]).Count - 1;
            Int32 SampCount2 = ((ArrayList)Data.SampVals[CP(Channel2, 0)]).Count - 1;
            Double TimeLast_ch1 = this.getScaledValue(Channel1, 0, SampCount1);
            Double TimeLast_ch2 = this.getScaledValue(Channel2, 0, SampCount2);
            Double TimeLast = Math.Min(TimeLast_ch1, TimeLast_ch2);
            return this.getTimeIndex(TimeLast, Channel1);
        }
        private Double getAproxValue(Double Time, int Channel, int Parameter)
        {
            // Linear interpolation between the samples around Time: when the nearest sample is not
            // after Time it pairs with the next one, otherwise with the previous one; at either
            // end the nearest sample is used twice and its value returned. E.g. t1 10, v1 2, t2
            // 12, v2 6 at Time 11 give 2 + 1 * 4 / 2 = 4.
            int iS = this.getTimeIndex(Time, Channel);
            Double t1, t2, v1, v2;
            if ((t1 = this.getScaledValue(Channel, 0 /*PARAMETER_TIMES*/, iS)) <= Time)
            {
                v1 = this.getScaledValue(Channel, Parameter, iS);
                if (iS + 1 < ((ArrayList)Data.SampVals[CP(Channel, Parameter)]).Count)
                {
                    t2 = this.getScaledValue(Channel, 0 /*PARAMETER_TIMES*/, iS + 1);
                    v2 = this.getScaledValue(Channel, Parameter, iS + 1);
                }
                else
                {
                    t2 = this.getScaledValue(Channel, 0 /*PARAMETER_TIMES*/, iS);
                    v2 = this.getScaledValue(Channel, Parameter, iS);
                }
            }
            else
            {
                t2 = this.getScaledValue(Channel, 0 /*PARAMETER_TIMES*/, iS);
                v2 = this.getScaledValue(Channel, Parameter, iS);
                if (iS - 1 >= 0)
                {
                    t1 = t1 = this.getScaledValue(Channel, 0 /*PARAMETER_TIMES*/, iS - 1);
                    v1 = this.getScaledValue(Channel, Parameter, iS - 1);
                }
                else
                {
                    t1 = t1 = this.getScaledValue(Channel, 0 /*PARAMETER_TIMES*/, iS);
                    v1 = this.getScaledValue(Channel, Parameter, iS);
                }
            }
            if (t1 == t2) return v1;
            else return v1 + (Time - t1) * (v2 - v1) / (t2 - t1);
        }
        /// <summary>
        /// Nastavuje baseline pro všechny kanály na rovnou hodnotě v daném indexu.
        /// </summary>
        /// <param name="Index">Index požadované hodnoty</param>
        public void SetBaseLine(int Index, int ChannelNrIndex)
        {
            // Negative indexes and a virtual source channel are ignored.
            if (Index < 0) return;
            if (this.IsVirtual(ChannelNrIndex)) return;
            // The raw time at Index on the chosen channel becomes the zero point for every real
            // channel, each using its own nearest sample to that time.
            Double zeroVal = (Double)((ArrayList)this.Data.SampVals[CP(ChannelNrIndex, 0)])[Index];
            lock (lObject)
            {
                // Per-channel notifications are suppressed and one ZeroData is raised after the
                // loop; the flag is set back to true, not to its previous value.
                this.eDataChangedEnabled = false;
                for (int ch = 0; ch < this.ChanCount; ch++)
                {
                    // zeroVal is a double, so this call resolves to the (channel, time) overload.
                    if (!this.IsVirtual(ch)) this.SetBaseLine(ch, zeroVal);
                }
                this.eDataChangedEnabled = true;
            }
            raiseEdataChanged(DataChangeType.ZeroData);

        }
        public void SetBaseLine(int channel, double time)
        {
            lock (lObject)
            {
                if (((ArrayList)this.Data.SampVals[CP(channel, 0)]).Count > 0)
                {
                    // Nearest sample by raw time; each measured parameter's baseline becomes its
                    // raw value there, while the time baseline is not changed here.
                    int Index = this.getTimeIndex(time, channel, true);
                    for (int p = 1; p < this.Header.ParCount; p++) 
                    {
                        this.Data.BaseLine[CP(channel, p)] = (Double)((ArrayList)this.Data.SampVals[CP(channel, p)])[Index];
                    }
                    this.validateCalcData(channel, false);
                }
            }
            raiseEdataChanged(DataChangeType.ZeroData);
        }
        /// <summary>
        /// Nastavuje baseline pro daný kanál na daný parametr
        /// </summary>
        /// <param name="Channel">Index kanálu</param>
        /// <param name="Params">Hodnota parametru</param>
        public void SetBaseLine(int Channel, Double[] bVals)
        {
            lock (lObject)
            {
                // bVals is indexed by parameter and entry 0 is not read, so it needs ParCount
                // entries.
                for (int i = 1; i < Header.ParCount; i++) Data.BaseLine[CP(Channel, i)] = bVals[i];
            }
            validateCalcData(Channel, false);
            raiseEdataChanged(DataChangeType.ZeroData);
        }
        public void ShiftTime(int Channel, Double timeOffset)
        {
            // Moves the channel's times back by timeOffset and its events along. An event shared
            // with other channels is split: the original keeps only this channel with the shifted
            // time, and a copy with the other channels keeps the old time. E.g. an event at 50 on
            // {0, 2} shifted by 10 on channel 0 gives 40 on {0} and 50 on {2}.
            ArrayList changeEventIndexes = new ArrayList();
            ArrayList newEventChIDs = new ArrayList();
            ArrayList timeVals;
            lock (lObject)
            {
                timeVals = (ArrayList)Data.SampVals[CP(Channel, 0)];
                for (int i = 0; i < timeVals.Count; i++) timeVals[i] = (double)timeVals[i] - timeOffset;
                for (int i = 0; i < Header.DeviceEvents.Count; i++)
                {
                    DeviceEvent.DevEvStruct ev = (DeviceEvent.DevEvStruct)Header.DeviceEvents[i];
                    DeviceEvent.ExplicitChannels(ref ev, Header.ChanCount);
                    if (ev.ChanID.Contains(Channel))
                    {
                        newEventChIDs.Clear();
                        foreach (int chan in ev.ChanID)                             
                            if (chan != Channel) newEventChIDs.Add(chan); 
                            else ev.SampTime -= timeOffset;
                        if (newEventChIDs.Count > 0)
                        {
                            DeviceEvent.DevEvStruct newEvent = new DeviceEvent.DevEvStruct();
                            newEvent = ev;
                            newEvent.SampTime = ((DeviceEvent.DevEvStruct)Header.DeviceEvents[i]).SampTime;
                            newEvent.ChanID = new int[newEventChIDs.Count];
                            newEventChIDs.CopyTo(newEvent.ChanID);
                            changeEventIndexes.Add(newEvent);
                            ev.ChanID = new[] { Channel };
                        }
                        Header.DeviceEvents[i] = ev;
                    }
                }
                foreach (DeviceEvent.DevEvStruct evTmp in changeEventIndexes) Header.DeviceEvents.Add(evTmp);

                SortDevEvents();
            }
            // Only this channel's cache is invalidated, and no notification is raised.
            this.validateCalcData(Channel, false);
        }

        public Double getStdDev(Int32 ch, Int32 para, Int32 count)
        {
            Double[] data;
            // LockObject returns lObject, so this is the same lock the other methods take.
            lock (LockObject)
            {
                int lastRecIndex = this.getSampCount(ch);
                // Takes the last count raw samples of the parameter; with fewer samples than count
                // the result is -1.
                if (lastRecIndex < count) return -1;
                data = new Double[count];

                int i = 0;
                for (int ind = lastRecIndex - count; ind < lastRecIndex; ind++) data[i++] = (Double)((ArrayList)Data.SampVals[CP(ch, para)])[ind];
            }
            return Tools.MathLib.StandardDeviation(data); 
        }
        public Double getStdDev(Int32 ch, Int32 para, Int32 count, Double mean)
        {
            Double[] data;
            lock (LockObject)
            {
                int lastRecIndex = this.getSampCount(ch);
                if (lastRecIndex < count) return -1;
                data = new Double[count];

                int i = 0;
                for (int ind = lastRecIndex - count; ind < lastRecIndex; ind++) data[i++] = (Double)((ArrayList)Data.SampVals[CP(ch, para)])[ind];
            }
            return Tools.MathLib.StandardDeviation(data);
        }
        public Double getMean(Int32 ch, Int32 para, Int32 count)
        {
            // Mean of the last count raw samples, or -1 when fewer exist.
            Double[] data;
            lock (LockObject)
            {
                int lastRecIndex = this.getSampCount(ch);
                if (lastRecIndex < count) return -1;
                data = new Double[count];

                int i = 0;
                for (int ind = lastRecIndex - count; ind < lastRecIndex; ind++) data[i++] = (Double)((ArrayList)Data.SampVals[CP(ch, para)])[ind];
            }
            return Tools.MathLib.Mean(data);
        }
        private Double Mean(Double[] vals, int CountOfLastValuesToCalculate)
        {
            // Averages the last CountOfLastValuesToCalculate values, or all of them when fewer
            // exist; e.g. five values with count 3 average the last three. An empty array divides
            // 0 by 0 and gives NaN.
            Double result = 0;
            for (int i = Math.Max(0, vals.Length - CountOfLastValuesToCalculate); i < vals.Length; i++) result += vals[i];
            return result / (vals.Length - Math.Max(0, vals.Length - CountOfLastValuesToCalculate));
        }
        #endregion

        #region General data settings metody
        public Color GetNextColor()
        {
            // A random color not contained in the combined ChanColors and PlotCriteria entries is
            // drawn first, then replaced by the first palette entry from the settings that is not
            // contained there; the palette takes precedence and the random color is the fallback.
            String[] palette = gSet.GSectionnLines("colour palette");
            Color clr = Tools.Tools.clrRandom();

            ArrayList clrs = new ArrayList();
            clrs.AddRange(Header.ChanColors);
            clrs.AddRange(Header.PlotCriteria);
            
            while (clrs.Contains(clr)) clr = Tools.Tools.clrRandom();
            for (int i = 0; i < palette.Length; i++)
            {
                Color newClr = gSet.ColorParse(palette[i],clr);
                if (!clrs.Contains(newClr))
                {
                    clr = newClr;
                    break;
                }
            }
            return clr;
        }
        #endregion

        #region Union

        #region Delegates, class members
        /// <summary>
        /// Shared store created when the class is initialized; its content comes from whichever of
        /// Init, Load or AddChannel is called on it.
        /// </summary>
        private static Stor instance = new Stor();
        public static Stor Instance
        {
            get { return instance; }
        }
        public Object LockObject
        {
            get { return lObject; }
            // Setting it changes the object every lock here uses from then on.
            set { lObject = value; }
        }
        /// <summary>
        /// Callback invoked once per processed sample and parameter by ApplyChannel and
        /// ApplyChannelNew.
        /// </summary>
        public delegate void PgBarIncDelegate();
        #endregion
        #region Actuable measurements
        /// <summary>
        /// Přidá nádobu s novými měřeními
        /// </summary>
        /// <param name="Values">Nová měření</param>
        public void AddSample(double[,] Values)
        {
            lock (lObject)
            {
                // Values is indexed [channel, parameter] with time at parameter 0; the new row's
                // index is channel 0's sample count before adding, so all real channels must hold
                // the same number of samples.
                int cnt = ((ArrayList)Data.SampVals[CP(0, 0)]).Count;
                for (int ch = 0; ch < Header.ChanCount; ch++)
                {
                    if (!(Boolean)Data.ChanIsVirtual[ch])
                    {
                        for (int par = 0; par < Header.ParCount; par++)
                        {
                            ((ArrayList)Data.SampVals[CP(ch, par)]).Add(Values[ch, par]);
                            // When channel 0 was empty before this row, each real channel's first
                            // values become its baselines, time included, so its scaled values
                            // start at 0.
                            if (cnt == 0)
                            {
                                Data.BaseLine[CP(ch, par)] = Values[ch, par];
                                validateCalcData(false);
                            }
                        }
                    }
                }

                // The scaled value of the new row is appended to each cache list, real channels
                // first and virtual ones after, the latter computed from their sources at the same
                // index.
                for (int ch = 0; ch < Header.ChanCount; ch++)
                    if (!(Boolean)Data.ChanIsVirtual[ch])  
                for (int par = 0; par < Header.ParCount; par++) 
                        ((ArrayList)CalcVals[CP(ch, par)]).Add(this.getScaledValue(ch, par, cnt));
                // calculate virt values
                for (int ch = 0; ch < Header.ChanCount; ch++)
                    if ((Boolean)Data.ChanIsVirtual[ch])
                {
                    for (int par = 0; par < Header.ParCount; par++)
                        ((ArrayList)CalcVals[CP(ch, par)]).Add(this.getScaledValue(ch, par, cnt));
                }
            }
            // NewSample is raised after the lock is released.
            raiseEdataChanged(DataChangeType.NewSample);
        }
        #endregion
        
        #region Tag for channel cursor or other extended informatins
        public object getChannelTag(Int32 Channel)
        {
            // Tags may hold any object; the text export replaces tags that are not DevEvStruct
            // values with user-note events.
            return this.Header.ChanTags[Channel];
        }
        public void setChannelTag(Int32 Channel, object Tag)
        {
            this.Header.ChanTags[Channel] = Tag;
        }
        #endregion
        #endregion
    }

    // Binder of the formatters that read a data file in Stor.Load. A .sdf file holds only the
    // [Serializable] types of this assembly and the framework types their fields keep: ArrayList,
    // Hashtable (MetaInformation), MemoryStream (LabBookStream) and Color (ChanColors, LineColor);
    // primitives, strings, DateTime and their arrays need no binding. Any other type named in a
    // file is refused with a SerializationException, so the file fails to load like a corrupt one.
    internal class StorBinder : SerializationBinder
    {
        /// <summary>
        /// Framework types allowed besides this assembly's own, matched by full name and simple
        /// assembly name.
        /// </summary>
        private static readonly Type[] frameworkTypes = { typeof(ArrayList), typeof(Hashtable), typeof(MemoryStream), typeof(Color) };

        /// <summary>
        /// AssemblyName.Name keeps only the simple name, so version, culture and key token are not
        /// compared. A type from this assembly is resolved by its full name, and any name that
        /// resolves to nothing throws SerializationException.
        /// </summary>
        public override Type BindToType(String assemblyName, String typeName)
        {
            String assembly = new AssemblyName(assemblyName).Name;
            Type type = null;
            if (assembly == typeof(Stor).Assembly.GetName().Name) type = typeof(Stor).Assembly.GetType(typeName);
            else foreach (Type t in frameworkTypes) if (t.FullName == typeName && t.Assembly.GetName().Name == assembly) type = t;
            if (type == null) throw new SerializationException("The type " + typeName + ", " + assemblyName + " is not allowed in a data file");
            return type;
        }
    }
}
