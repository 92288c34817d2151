using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// Shared helpers of the converters and editors: translations, the server being edited, and whether a
    /// conversion is the one System.Configuration makes for the stored text.
    /// </summary>
    internal static class GridText
    {
        /// <summary>
        /// True when the call reads or writes the stored (invariant) text: System.Configuration calls the converter
        /// through ConvertFromInvariantString/ConvertToInvariantString, i.e. without a context and with the invariant culture.
        /// </summary>
        public static bool IsStorage(ITypeDescriptorContext context, CultureInfo culture)
        {
            return context == null && (culture == null || culture.Equals(CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// The key translated by the host's dictionary; the key itself when there is no translation.
        /// </summary>
        public static string Localize(string key)
        {
            if (String.IsNullOrEmpty(key) || GlobalData.TranslateManager == null) return key;
            try
            {
                return GlobalData.TranslateManager.Localize(key);
            }
            catch (Exception)
            {
                return key;
            }
        }

        /// <summary>
        /// The key translated by the plug-in's own dictionary, else by the host's.
        /// </summary>
        public static string Localize(DeviceServer server, string key)
        {
            DictionaryResource dictionary = ServerDictionary(server);
            if (dictionary != null && !String.IsNullOrEmpty(key))
            {
                try
                {
                    string text = dictionary.Localize(key);
                    if (!String.IsNullOrEmpty(text) && text != key) return text;
                }
                catch (Exception)
                {
                }
            }
            return Localize(key);
        }

        /// <summary>
        /// True when text is the key or one of its translations (any language, host's or plug-in's dictionary).
        /// Reads the dictionaries only, so it is safe while the configuration is being loaded.
        /// </summary>
        public static bool IsTextOf(string key, string text, DeviceServer server = null)
        {
            if (key == null || text == null) return false;
            if (String.Equals(key, text, StringComparison.OrdinalIgnoreCase)) return true;
            return HasTranslation(GlobalData.TranslateManager, key, text) ||
                   HasTranslation(ServerDictionary(server), key, text);
        }

        private static bool HasTranslation(DictionaryResource dictionary, string key, string text)
        {
            if (dictionary == null) return false;
            foreach (Dictionary<string, string> language in new Dictionary<string, string>[] { dictionary.en, dictionary.ru, dictionary.bg, dictionary.ro })
            {
                string translation;
                if (language != null && language.TryGetValue(key, out translation) &&
                    String.Equals(translation, text, StringComparison.CurrentCultureIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }

        private static DictionaryResource ServerDictionary(DeviceServer server)
        {
            if (server == null || GlobalData.GlobalTranslateManager == null) return null;
            try
            {
                DictionaryResource dictionary;
                return GlobalData.GlobalTranslateManager.TryGetValue(server.ToString(), out dictionary) ? dictionary : null;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// The plug-in instance of the section being edited (or of the current section), or null.
        /// </summary>
        public static DeviceServer CurrentServer(ITypeDescriptorContext context)
        {
            try
            {
                string serverId = null;
                ServerSectionConfig section = context == null ? null : context.Instance as ServerSectionConfig;
                if (section != null) serverId = section.ServerId;
                if (String.IsNullOrEmpty(serverId)) serverId = GlobalData.CurrentSection;
                if (GlobalData.ServerCollection == null || String.IsNullOrEmpty(serverId)) return null;
                return GlobalData.ServerCollection.Find(server => server != null && server.ServerId == serverId);
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
