/*
 * Describes one event of an assay run as a DevEvStruct and turns it into what a chart shows: a
 * label string, an image, a small image or an icon, each chosen by a switch on DevEvType. Channel
 * lists travel between user-typed text such as "1,3" and zero-based ID arrays, where a null array
 * stands for all channels. checkChannelArray should accept a text before getChannelArray parses
 * it. Event content is a boxed struct whose type follows the event type: a message for user notes,
 * injection data for injection starts. All members are static, and the only shared state is the
 * cached default label kind.
 */
using System;
using System.Diagnostics;
using System.Drawing;

namespace Storage
{
    /// <summary>
    /// Device events and their presentation
    /// </summary>
    public class DeviceEvent
    {
        /// <summary>
        /// DevEvStrig numbering starts at 1, so 0 names no member and marks "not read yet". The
        /// first call to the one-argument getEventString replaces it with the configured value,
        /// which is then kept for the rest of the process.
        /// </summary>
        private static DevEvStrig dfltDevEvStrig = (DevEvStrig)0;

        /// <summary>
        /// Struct Device Event
        /// </summary>
        [Serializable]
        public struct DevEvStruct
        {
            /// <summary>
            /// Type of Event independent of device
            /// </summary>
            public DevEvType DevEvType;
            /// <summary>
            /// IDs of Channel, which are affected by an event
            /// </summary>
            public int[] ChanID;
            /// <summary>
            /// IDs of Channel, which are affected by a control channel event
            /// </summary>
            public int[] CtrlID;
            /// <summary>
            /// IDs of Parameter, which are affected by an event
            /// </summary>
            public int[] ParID;
			/// <summary>
			/// Time in sampling cycles since the begining of experiment
			/// </summary>
			public double SampTime;
			/// <summary>
			/// Actual Time and Date the event occured or should happen
			/// </summary>
			public DateTime RealTime;
            /// <summary>
            /// DevEventContentStructure or Stirng Message or null
            /// </summary>
            public Object Content;
            /// <summary>
            /// Reserved, Do not use
            /// </summary>
            public Object Tag;
        }

        /// <summary>
        /// Every event type, in enum order. getEventType searches this array, so a type left out
        /// here can never be found by name.
        /// </summary>
        public static DevEvType[] DevEvTypes = { 
                                                    DevEvType.UserNote, 
                                                    DevEvType.AppMessage, 
                                                    DevEvType.InjectionStartCycle, 
                                                    DevEvType.InjectionStopCycle, 
                                                    DevEvType.InjectionStartInject, 
                                                    DevEvType.InjectionStopInject, 
                                                    DevEvType.Unknown };
        
        /// <summary>
        /// The same list without AppMessage and Unknown.
        /// </summary>
        public static DevEvType[] DevEvTypesUser = { 
                                                        DevEvType.UserNote, 
                                                        DevEvType.InjectionStartCycle, 
                                                        DevEvType.InjectionStopCycle, 
                                                        DevEvType.InjectionStartInject, 
                                                        DevEvType.InjectionStopInject };
        
        /// <summary>
        /// Holds the raw enum names from ToString, such as "InjectionStartCycle", not the display
        /// names that getEventName returns.
        /// </summary>
        public static System.Collections.ArrayList DevEvTypesList
                = new System.Collections.ArrayList(new string[] {   DevEvType.UserNote.ToString(),
                                                                    DevEvType.AppMessage.ToString(), 
                                                                    DevEvType.InjectionStartCycle.ToString(), 
                                                                    DevEvType.InjectionStopCycle.ToString(), 
                                                                    DevEvType.InjectionStartInject.ToString(), 
                                                                    DevEvType.InjectionStopInject.ToString(), 
                                                                    DevEvType.Unknown.ToString()
                                                                 });
        /// <summary>
        /// String form of DevEvTypesUser, again as enum names.
        /// </summary>
        public static System.Collections.ArrayList DevEvTypesListUser
                = new System.Collections.ArrayList(new string[] {   DevEvType.UserNote.ToString(), 
                                                                    DevEvType.InjectionStartCycle.ToString(), 
                                                                    DevEvType.InjectionStopCycle.ToString(), 
                                                                    DevEvType.InjectionStartInject.ToString(), 
                                                                    DevEvType.InjectionStopInject.ToString()
                                                                 });

        
        /// <summary>
        /// Fill Empty Channel array with all channels
        /// </summary>
        /// <param name="de">Event</param>
        /// <param name="ChanCount">number of channels in experiment</param>
        public static void ExplicitChannelsparameters(ref DevEvStruct de, int ChanCount, int ParCount)
        {
            // Both helpers replace only null arrays, so an event that already lists its channels
            // or parameters keeps them.
            ExplicitChannels(ref de, ChanCount);
            ExplicitParameters(ref de, ParCount);
        }

        /// <summary>
        /// Turns the null "all channels" form into an explicit list: ChanCount 3 gives {0,1,2}. A
        /// non-null ChanID is left as it is, even if it is shorter than ChanCount.
        /// </summary>
        public static void ExplicitChannels(ref DevEvStruct de, int ChanCount)
        {
            if (de.ChanID == null)
            {
                de.ChanID = new int[ChanCount];
                for (int i = 0; i < ChanCount; i++) de.ChanID[i] = i;
            }
        }

        /// <summary>
        /// Same rule as ExplicitChannels, applied to ParID and ParCount.
        /// </summary>
        public static void ExplicitParameters(ref DevEvStruct de, int ParCount)
        {
            if (de.ParID == null)
            {
                de.ParID = new int[ParCount];
                for (int i = 0; i < ParCount; i++) de.ParID[i] = i;
            }
        }

        /// <summary>
        /// Shift channel IDs of the event
        /// </summary>
        /// <param name="de">Event</param>
        /// <param name="ChannelShift">value added to every channel ID</param>
        public static void ShiftChannels(ref DevEvStruct de, int ChannelShift)
        {
            // A null ChanID means all channels and stays null. Otherwise each ID is offset in
            // place: {0,2} with shift 4 becomes {4,6}.
            if (de.ChanID != null)
            {
                for (int i = 0; i < de.ChanID.Length; i++) de.ChanID[i] = de.ChanID[i] + ChannelShift;
            }
        }

        public static string getChannelList(DevEvStruct dev)
        {
            // Returns "all" for the null form. getChannelArray and checkChannelArray treat that
            // same word as all channels.
            string chList = "all";
            if (dev.ChanID != null)
            {
                chList = "";
                // Stored IDs are zero-based but shown one-based: {0,2} becomes "1,3,", and the
                // next line drops the trailing comma to give "1,3".
                for (int i = 0; i < dev.ChanID.Length; i++) chList = chList + (1 + dev.ChanID[i]).ToString() + ",";
                if (chList != "") chList = chList.Substring(0, chList.Length - 1);
            }
            return chList;
        }

        public static bool checkChannelArray(string chList, Stor assay)
        {
            bool isOK = true;

            // Case and outer blanks are ignored, so " ALL " counts as all channels. A null chList
            // throws NullReferenceException here.
            string chListL = chList.ToLower().Trim();

            if (chListL != String.Empty && chListL != "all")
            {
                // Each comma-separated piece goes to Tools.Tools.IsNumber with bounds 1 and
                // assay.ChanCount. Once one piece fails, && skips the checks for the rest and the
                // result stays false.
                string[] arra = chListL.Split(new char[] { ',' });
                foreach (string ch in arra)
                    isOK = isOK && Tools.Tools.IsNumber(ch, 1, assay.ChanCount, true);
            }

            return isOK;
        }

        public static int[] getChannelArray(string chList)
        {
            // Null is the "all channels" form, returned for an empty text or "all".
            int[] chArra = null;

            string chListL = chList.ToLower().Trim();
            
            if (chListL != String.Empty && chListL != "all")
            {
                // Reverses getChannelList: "1,3" gives {0,2}. int.Parse accepts blanks around a
                // piece, so "1, 3" works, but a non-numeric piece throws FormatException. For that
                // reason the text should pass checkChannelArray first.
                string[] arra = chListL.Split(new char[] { ',' });
                chArra = new int[arra.Length];
                for(int i = 0; i < arra.Length; i++)
                    chArra[i] = int.Parse(arra[i]) - 1;
            }

            return chArra;
        }


        /// <summary>
        /// Gets DevEvStrig using a string.
        /// </summary>
        /// <param name="strType">Type of Event String content of Event String</param>
        /// <returns>DevEvStrig value</returns>
        public static DevEvStrig getDevEvStrig(string strType)
        {
            // Any unrecognised text, including an empty one, falls back to Samplename.
            DevEvStrig ret = DevEvStrig.Samplename;
            // The cases are the enum member names in lower case, so DevEvStrig.X.ToString() comes
            // back through this method as X whatever its casing.
            switch (strType.Trim().ToLower())
            {
                case "volume": ret = DevEvStrig.Volume; break;
                case "samplename": ret = DevEvStrig.Samplename; break;
                case "volumeandconcentration": ret = DevEvStrig.VolumeAndConcentration; break;
                case "flowrate": ret = DevEvStrig.Flowrate; break;
                case "concentration": ret = DevEvStrig.Concentration; break;
                case "everything": ret = DevEvStrig.Everything; break;
                case "printing": ret = DevEvStrig.Printing; break;
                case "analyserinfo": ret = DevEvStrig.AnalyserInfo; break;
                case "biacoreprefix": ret = DevEvStrig.BiaCorePrefix; break;
                case "sampletime": ret = DevEvStrig.SampleTime; break;
                case "realtime": ret = DevEvStrig.RealTime; break;
            }

            return ret;
        }

        /// <summary>
        /// Injection Event structure
        /// </summary>
        [Serializable]
        public struct DevEvContentInjection
        {
            public string Reagent;
            /// <summary>
            /// In the VolumeAndConcentration label a value of 0 is left out. Each unit is a
            /// separate string appended after its number.
            /// </summary>
            public double Concentration;
            public string ConcentrationUnit;
            public double Volume;
            public string VolumeUnit;
            public double FlowRate;
            public string FlowRateUnit;
            public double DissociationTime;
        }

        /// <summary>
        /// Message Event structure
        /// </summary>
        [Serializable]
        public struct DevEvContentMessage
        {
            public string Message;
        }

        /// <summary>
        /// Gets EventString using Event and the default annotation content
        /// </summary>
        /// <param name="ev">Device Event to read</param>
        /// <returns>String to be shown</returns>
        public static string getEventString(DevEvStruct ev)
        {
            // The default comes from the "graph" settings section, with Concentration as the
            // fallback text, and is parsed through getDevEvStrig.
            if (dfltDevEvStrig == 0) dfltDevEvStrig = getDevEvStrig(AppSettings.gSet.GStr("graph", "InjectionStartInject annotation content", DevEvStrig.Concentration.ToString()));
            return getEventString(ev, dfltDevEvStrig);
        }

        public static string getEventString(DevEvStruct ev, DevEvStrig devEvString)
        {
            // A baseline of 0 makes the sample-time labels show SampTime as it is.
            return getEventString(ev, devEvString, 0);
        }

        public static string getEventString(DevEvStruct ev, DevEvStrig devEvString, double timeBaseLine)
        {
            // Stays empty when a user note has no content.
            string DevEvString = "";
            DevEvContentInjection devInj;
            DevEvContentMessage devMesg;
            string chList = "";
            // This channel text is used only by the default injection label. IDs are listed as
            // stored, without the +1 that getChannelList applies.
            if (ev.ChanID == null) chList = "all";
            else
            {
                foreach (int i in ev.ChanID)
                    chList = chList + i.ToString() + ",";
                // Guards the Substring for an empty ChanID array, which adds nothing to chList.
                if (chList != "") chList = chList.Substring(0, chList.Length - 1);
            }
            switch (ev.DevEvType)
            {
                // These types carry no content, so only two label forms exist for them: the time
                // offset, or the display name plus the timestamp. AppMessage shows the name
                // "Unknown", because getEventName has no case for it.
                case DevEvType.AppMessage:
                case DevEvType.InjectionStartCycle: 
                case DevEvType.InjectionStopCycle:
                case DevEvType.InjectionStopInject:
                {
                    switch(devEvString)
                    {
                        case DevEvStrig.SampleTime:
                        // Offset from the baseline with one decimal: SampTime 125.34 and baseline
                        // 100 give "25.3 [s]".
                        DevEvString = (ev.SampTime - timeBaseLine).ToString("#0.0 [s]");
                        break;

                        default:
                        DevEvString = getEventName(ev) + ev.RealTime.ToString(" yyMMdd HH:mm");
                        break;
                    }
                    break;
                }

                case DevEvType.UserNote:
                {
                    if (ev.Content != null)
                    {
                        // Content must be a boxed DevEvContentMessage. Any other boxed type throws
                        // InvalidCastException.
                        devMesg = (DevEvContentMessage)ev.Content;
                        DevEvString = devMesg.Message;
                    }
                    break;
                }

                case DevEvType.InjectionStartInject:
                	{
						// Unboxing requires Content to hold a DevEvContentInjection. A null
						// Content throws NullReferenceException, and another type throws
						// InvalidCastException.
						devInj = (DevEvContentInjection)ev.Content;
						switch (devEvString)
						{
							case DevEvStrig.Volume:
								DevEvString = devInj.Volume.ToString() + " " + devInj.VolumeUnit;
								break;

							case DevEvStrig.Samplename:
								DevEvString = devInj.Reagent;
								break;

							case DevEvStrig.VolumeAndConcentration:
								// Reagent "A", Volume 50 and unit "ul" give "A 50ul". With
								// Concentration 10 and unit "nM" it becomes "A 50ul, 10nM".
								DevEvString = devInj.Reagent + " " + devInj.Volume.ToString() + devInj.VolumeUnit;
								if (devInj.Concentration != 0)
									DevEvString = DevEvString + ", " + devInj.Concentration.ToString() + devInj.ConcentrationUnit;
								break;

							case DevEvStrig.Flowrate:
								DevEvString = devInj.FlowRate + " " + devInj.FlowRateUnit;
								break;

							case DevEvStrig.Concentration:
								DevEvString = devInj.Reagent + " (" + devInj.Concentration + " " + devInj.ConcentrationUnit + ")";
								break;

							case DevEvStrig.Everything:
								// Multi-line tooltip-style text: reagent and timestamp first, then
								// one line each for concentration, volume and flow rate.
								DevEvString = devInj.Reagent + ev.RealTime.ToString(" yyMMdd HH:mm") +
												"\n Concentration " + devInj.Concentration + " " + devInj.ConcentrationUnit +
											  "\n Volume        " + devInj.Volume.ToString() + " " + devInj.VolumeUnit +
											  "\n Flowrate      " + devInj.FlowRate + " " + devInj.FlowRateUnit;
								break;

							case DevEvStrig.Printing:
								// Tab-separated columns in a fixed order: reagent, timestamp,
								// concentration, volume, flow rate.
								DevEvString = devInj.Reagent + "\t " + ev.RealTime.ToString(" yyMMdd HH:mm") + "\t " + devInj.Concentration + " " +
											  devInj.ConcentrationUnit + "\t " + devInj.Volume.ToString() + " " + devInj.VolumeUnit + "\t " + devInj.FlowRate + " " +
											  devInj.FlowRateUnit;
								break;

							case DevEvStrig.AnalyserInfo:
								// Reagent followed by the offset, for example "A 25.3s" for an
								// offset of 25.34.
								DevEvString = devInj.Reagent + (ev.SampTime - timeBaseLine).ToString(" #0.0s");
								break;

							case DevEvStrig.BiaCorePrefix:
								// Timestamp only, without the leading space the other formats put
								// before it.
								DevEvString = ev.RealTime.ToString("yyMMdd HH:mm");
								break;
							
							case DevEvStrig.SampleTime:
								DevEvString = (ev.SampTime - timeBaseLine).ToString("#0.0 [s]");
								break;

							case DevEvStrig.RealTime:
								DevEvString = getEventName(ev) + ev.RealTime.ToString(" yyMMdd HH:mm");
								break;

							default:
								// Every named DevEvStrig member has its own case, so this runs
								// only for a value with no name, such as (DevEvStrig)0.
								DevEvString = devInj.Reagent + " on " + chList + "\r" +
											  devInj.Volume.ToString() + " " + devInj.VolumeUnit;
								break;
						}
						break;
               	}
                
                default:
                {
                    // Reached for DevEvType.Unknown and for any unnamed value. The placeholder is
                    // shown and the problem is logged through Trace.TraceError.
                    DevEvString = "?unknown?";
                    Trace.TraceError("Error /4kasla8s6/ by creating DeviceEventString : unknow DeviceEventType {0}", ev.DevEvType);
                    break;
                }
	            
            }
            return DevEvString;
        }

        public static string getEventName(DevEvStruct dev)
        {
            return getEventName(dev.DevEvType);
        }

        public static string getEventName(DevEvType DevEvType)
        {
            string name = DevEvType.ToString();
            // AppMessage and Unknown both fall to "Unknown", so a display name alone cannot tell
            // them apart.
            switch (DevEvType)
            {
                case DevEvType.UserNote: name = "Report"; break;
                case DevEvType.InjectionStartCycle: name = "Start Cycle"; break;
                case DevEvType.InjectionStopCycle: name = "Stop Cycle"; break;
				case DevEvType.InjectionStartInject : name = "Start Inject"; break;
                case DevEvType.InjectionStopInject: name = "Stop Inject"; break;
                default: name = "Unknown"; break;
            }
            return name;
        }

        public static DevEvType getEventType(string eventName)
        {
            // A name that matches nothing returns UserNote.
            DevEvType ret = DevEvType.UserNote;

            foreach (DevEvType type in DevEvTypes)
            {
                // Accepts either the enum name or the display name, compared case-sensitively. The
                // loop does not stop at a match, so the last one wins: "Unknown" matches
                // AppMessage by display name, and then Unknown itself, which is returned.
                if (type.ToString() == eventName || getEventName(type) == eventName) ret = type;
            }

            return ret;
        }

        /// <summary>
        /// Type of Device Event
        /// </summary>
        public enum DevEvType
        {
            /// <summary>
            /// UserNote is 0 and therefore default(DevEvType), so a freshly created DevEvStruct
            /// counts as a user note.
            /// </summary>
            UserNote = 0,
            AppMessage,
            InjectionStartCycle,
            InjectionStopCycle,
            InjectionStartInject,
            InjectionStopInject,
            Unknown
        }

        /// <summary>
        /// Get eventImage
        /// </summary>
        public static Image getImage(DevEvStruct dev)
        {
            // Unknown has no case, so the caller gets null for it. AppMessage shares the note
            // image.
            Image b = null;
            switch (dev.DevEvType)
            {
                case DevEvType.UserNote: b = ResourceStorage.Notepad; break;
                case DevEvType.AppMessage: b = ResourceStorage.Notepad; break;
                case DevEvType.InjectionStartCycle: b = ResourceStorage.CycleStart; break;
                case DevEvType.InjectionStopCycle: b = ResourceStorage.CycleStop; break;
                case DevEvType.InjectionStartInject: b = ResourceStorage.InjectionStart; break;
                case DevEvType.InjectionStopInject: b = ResourceStorage.InjectionStop; break;
            }
            return b;
        }

        /// <summary>
        /// Get eventSmallImage
        /// </summary>
        public static Image getImageSmall(DevEvStruct dev)
        {
            // Same mapping as getImage, using the small variants.
            Image b = null;
            switch (dev.DevEvType)
            {
                case DevEvType.UserNote: b = ResourceStorage.NotepadSmall; break;
                case DevEvType.AppMessage: b = ResourceStorage.NotepadSmall; break;
                case DevEvType.InjectionStartCycle: b = ResourceStorage.CycleStartSmall; break;
                case DevEvType.InjectionStopCycle: b = ResourceStorage.CycleStopSmall; break;
                case DevEvType.InjectionStartInject: b = ResourceStorage.InjectionStartSmall; break;
                case DevEvType.InjectionStopInject: b = ResourceStorage.InjectionStopSmall; break;
            }
            return b;
        }

        /// <summary>
        /// Get eventBigIcon
        /// </summary>
        public static Icon getIcon(DevEvStruct dev)
        {
            // Unlike the images, AppMessage has no icon here, so both AppMessage and Unknown
            // return null.
            Icon b = null;
            switch (dev.DevEvType)
            {
                case DevEvType.UserNote: b = ResourceStorage.NotepadIcon; break;
                case DevEvType.InjectionStartCycle: b = ResourceStorage.CycleStartIcon; break;
                case DevEvType.InjectionStopCycle: b = ResourceStorage.CycleStopIcon; break;
                case DevEvType.InjectionStartInject: b = ResourceStorage.InjectionStartIcon; break;
                case DevEvType.InjectionStopInject: b = ResourceStorage.InjectionStopIcon; break;
            }
            return b;
        }

    }
}
