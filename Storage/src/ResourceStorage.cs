/*
 * Strongly typed accessors for bitmap and icon resources embedded under the name
 * "Storage.ResourceStorage". Every property goes through one lazily created ResourceManager and
 * looks up its object by a fixed key in the culture held in Culture. When Culture is null, the
 * lookup uses the current thread's UI culture. Renaming an entry in the resource file without
 * changing the matching key string here makes that property return null.
 */
namespace Storage {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class ResourceStorage {
        
        /// <summary>
        /// Created on first access to ResourceManager and reused for all later lookups.
        /// </summary>
        private static global::System.Resources.ResourceManager resourceMan;
        
        /// <summary>
        /// Null until set; a null culture makes lookups follow the thread's current UI culture.
        /// </summary>
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal ResourceStorage() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                // The check and assignment are not locked, so two threads can each build a
                // manager; either one gives the same lookups.
                if (object.ReferenceEquals(resourceMan, null)) {
                    // The base name must match the embedded resource name, and the resource is
                    // read from the assembly that contains this class.
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Storage.ResourceStorage", typeof(ResourceStorage).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static System.Drawing.Bitmap CycleStart {
            get {
                // GetObject returns null when no entry has this key; the cast then yields null
                // rather than throwing.
                object obj = ResourceManager.GetObject("CycleStart", resourceCulture);
                // The cast throws if the entry exists but is not a Bitmap, for example if it was
                // stored as an icon.
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        /// Icon entries are kept separate from bitmap entries of the same name, so each needs its
        /// own key and cast type.
        /// </summary>
        internal static System.Drawing.Icon CycleStartIcon {
            get {
                object obj = ResourceManager.GetObject("CycleStartIcon", resourceCulture);
                return ((System.Drawing.Icon)(obj));
            }
        }
        
        /// <summary>
        /// The Small variant is its own resource entry and is not scaled from CycleStart.
        /// </summary>
        internal static System.Drawing.Bitmap CycleStartSmall {
            get {
                object obj = ResourceManager.GetObject("CycleStartSmall", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap CycleStop {
            get {
                object obj = ResourceManager.GetObject("CycleStop", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Icon CycleStopIcon {
            get {
                object obj = ResourceManager.GetObject("CycleStopIcon", resourceCulture);
                return ((System.Drawing.Icon)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap CycleStopSmall {
            get {
                object obj = ResourceManager.GetObject("CycleStopSmall", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        /// Like the cycle images, the injection images come as a normal bitmap, an icon and a small
        /// bitmap, each looked up by its own key.
        /// </summary>
        internal static System.Drawing.Bitmap InjectionStart {
            get {
                object obj = ResourceManager.GetObject("InjectionStart", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Icon InjectionStartIcon {
            get {
                object obj = ResourceManager.GetObject("InjectionStartIcon", resourceCulture);
                return ((System.Drawing.Icon)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap InjectionStartSmall {
            get {
                object obj = ResourceManager.GetObject("InjectionStartSmall", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap InjectionStop {
            get {
                object obj = ResourceManager.GetObject("InjectionStop", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Icon InjectionStopIcon {
            get {
                object obj = ResourceManager.GetObject("InjectionStopIcon", resourceCulture);
                return ((System.Drawing.Icon)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap InjectionStopSmall {
            get {
                object obj = ResourceManager.GetObject("InjectionStopSmall", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        /// Every access fetches the object from the resource manager again; callers that draw often
        /// may want to keep the returned bitmap.
        /// </summary>
        internal static System.Drawing.Bitmap Notepad {
            get {
                object obj = ResourceManager.GetObject("Notepad", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Icon NotepadIcon {
            get {
                object obj = ResourceManager.GetObject("NotepadIcon", resourceCulture);
                return ((System.Drawing.Icon)(obj));
            }
        }
        
        /// <summary>
        /// Last accessor; new images need a matching property here with the same key string as the
        /// resource entry.
        /// </summary>
        internal static System.Drawing.Bitmap NotepadSmall {
            get {
                object obj = ResourceManager.GetObject("NotepadSmall", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
    }
}
