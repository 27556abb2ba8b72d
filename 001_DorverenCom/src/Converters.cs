using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Reflection;
using System.Resources;

namespace Dorveren.Com.Converters {
    /// <summary>
    /// Enum の表示名をリソースから取得する TypeConverter。
    /// A member's caption is the string resource "&lt;EnumType&gt;_&lt;Member&gt;" in the resources of the
    /// assembly that declares the enum, named "&lt;Namespace&gt;.Resources": the enum's own namespace is
    /// tried first, then each enclosing one, so Dorveren.Licensing enums use Dorveren.Resources and
    /// Dorveren.Com enums use Dorveren.Com.Resources. A member without a resource shows its name.
    /// </summary>
    public class ResourceEnumConverterBase : EnumConverter {
        /// <summary>
        /// One ResourceManager per assembly and namespace; null where no resources were found.
        /// </summary>
        private static readonly Dictionary<string, ResourceManager> managers = new Dictionary<string, ResourceManager>();

        public ResourceEnumConverterBase(Type type) : base(type) {
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType) {
            if(destinationType == typeof(string) && value != null) {
                Enum e = value as Enum ?? (Enum)Enum.ToObject(EnumType, value);
                return Text(e, true, culture);
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) {
            if(value is string s) {
                // A caption or member name, or for a flags enum a list of them separated by commas.
                ulong bits = 0;
                foreach(string part in s.Split(',')) {
                    FieldInfo found = null;
                    foreach(FieldInfo f in EnumType.GetFields(BindingFlags.Public | BindingFlags.Static)) {
                        if(string.Equals(part.Trim(), Caption(f, true, culture), StringComparison.OrdinalIgnoreCase) ||
                           string.Equals(part.Trim(), f.Name, StringComparison.OrdinalIgnoreCase)) {
                            found = f;
                            break;
                        }
                    }
                    if(found == null) {
                        return base.ConvertFrom(context, culture, value);
                    }
                    bits |= Bits(found.GetValue(null));
                }
                return Enum.ToObject(EnumType, bits);
            }
            return base.ConvertFrom(context, culture, value);
        }

        /// <summary>
        /// 表示名。フラグは ", " で区切る
        /// </summary>
        /// <param name="value"></param>
        /// <param name="localized">true: captions from the resources; false: member names</param>
        /// <returns></returns>
        public static string ConvertToString(Enum value, Boolean localized) {
            return Text(value, localized, null);
        }

        private static string Text(Enum value, Boolean localized, CultureInfo culture) {
            Type type = value.GetType();
            ulong bits = Bits(value);
            FieldInfo[] fields = type.GetFields(BindingFlags.Public | BindingFlags.Static);

            // A member with exactly this value (the first one declared), also 0 and composites such
            // as AllBorders.
            foreach(FieldInfo f in fields) {
                if(Bits(f.GetValue(null)) == bits) {
                    return Caption(f, localized, culture);
                }
            }
            if(!type.IsDefined(typeof(FlagsAttribute), false) || bits == 0) {
                return value.ToString();
            }

            // Every member whose bits are all set, less those that a larger listed member covers
            // (BackgroundIndex stands for Background too). Bits no member names stay as a number.
            List<FieldInfo> set = new List<FieldInfo>();
            ulong named = 0;
            foreach(FieldInfo f in fields) {
                ulong m = Bits(f.GetValue(null));
                if(m != 0 && (bits & m) == m) {
                    set.Add(f);
                    named |= m;
                }
            }
            List<string> parts = new List<string>();
            foreach(FieldInfo f in set) {
                ulong m = Bits(f.GetValue(null));
                if(!set.Exists(o => { ulong n = Bits(o.GetValue(null)); return n != m && (n & m) == m; })) {
                    parts.Add(Caption(f, localized, culture));
                }
            }
            if((bits & ~named) != 0) {
                parts.Add((bits & ~named).ToString(CultureInfo.InvariantCulture));
            }
            return string.Join(", ", parts);
        }

        private static string Caption(FieldInfo f, Boolean localized, CultureInfo culture) {
            if(localized) {
                ResourceManager rm = GetResourceManager(f.DeclaringType);
                string s = rm?.GetString(f.DeclaringType.Name + "_" + f.Name, culture);
                if(s != null) {
                    return s;
                }
            }
            return f.Name;
        }

        private static ResourceManager GetResourceManager(Type type) {
            Assembly asm = type.Assembly;
            string key = asm.FullName + "|" + type.Namespace;
            lock(managers) {
                if(!managers.TryGetValue(key, out ResourceManager rm)) {
                    for(string ns = type.Namespace; !string.IsNullOrEmpty(ns); ns = ns.Contains(".") ? ns.Substring(0, ns.LastIndexOf('.')) : null) {
                        if(asm.GetManifestResourceInfo(ns + ".Resources.resources") != null) {
                            rm = new ResourceManager(ns + ".Resources", asm);
                            break;
                        }
                    }
                    managers[key] = rm;
                }
                return rm;
            }
        }

        /// <summary>
        /// The value as 64 bits; signed values are sign-extended, as for every member alike.
        /// </summary>
        private static ulong Bits(object value) {
            if(Convert.GetTypeCode(value) == TypeCode.UInt64) {
                return Convert.ToUInt64(value, CultureInfo.InvariantCulture);
            }
            return unchecked((ulong)Convert.ToInt64(value, CultureInfo.InvariantCulture));
        }
    }
}
