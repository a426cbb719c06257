/*
 * Saves settings to JSON files and loads them back, in two forms: a string-to-string dictionary
 * written indented with System.Text.Json, or a ConvertConfig that serializes and deserializes
 * itself. Restore refills a dictionary from data events after resetting each one to its default,
 * and RestoreConfig swaps in a fresh ConvertConfig. The _settings field is a working copy that
 * Write fills and serializes and that Read replaces with the parsed file. Every read or write
 * method returns false on a null path or on an exception it catches, and it logs the exception
 * first.
 */
using System.IO;
using System.Collections.Generic;
using System.Text.Json;

namespace InSight.UiSettings.ImportExport
{
    using P1.ImageSdk;

    internal class ImportExportSettings
    {
        Dictionary<string, string> _settings = new Dictionary<string, string>();

        public ImportExportSettings()
        {
        }

        public bool Restore(List<P1Infrastructure.DataEvents.DataEventBase> dataEvent, Dictionary<string, string> data)
        {
            // The dictionary is emptied first so that it holds only these events afterwards; Add
            // throws if two events share a Name.
            data.Clear();
            foreach (var arg in dataEvent)
            {
                // Each event is reset before it is serialized, so the dictionary receives default
                // values and not the current ones.
                arg.SetToDefault();
                data.Add(arg.Name, arg.Serialize());
            }
            return true;
        }

        public bool RestoreConfig(ref ConvertConfig data)
        {
            // The caller's variable is replaced with a new default instance through the ref
            // parameter, and the method always reports success.
            data = new ConvertConfig();
            return true;
        }

        public bool Write(Dictionary<string, string> data, string path)
        {
            // A null path returns before _settings is touched; an empty or invalid path reaches
            // WriteAllText, which throws, and that is caught below.
            if (path == null)
            {
                return false;
            }
            
            // The copy in _settings is what gets serialized, and its previous contents are
            // discarded.
            _settings.Clear();
            foreach (var arg in data)
            {
                _settings.Add(arg.Key, arg.Value);
            }

            JsonSerializerOptions options = new JsonSerializerOptions();
            options.WriteIndented = true;

            string jsonString = JsonSerializer.Serialize(_settings, options);
    
            try
            {
                // Any existing file at the path is overwritten.
                File.WriteAllText(path, jsonString);
            }
            catch (System.Exception ex)
            {
                P1Infrastructure.Logging.Logger.LogError("Could not write export file. " + ex.Message);
                return false;
            }
            return true;
        }

        public bool WriteConfig(ConvertConfig data, string path)
        {
            if (path == null)
            {
                return false;
            }

            // Serialization runs outside the try, so only file-writing exceptions are turned into
            // false here.
            string jsonString = data.Serialize();

            try
            {
                File.WriteAllText(path, jsonString);
            }
            catch (System.Exception ex)
            {
                P1Infrastructure.Logging.Logger.LogError("Could not write export file. " + ex.Message);
                return false;
            }
            return true;
        }

        public bool Read(ref Dictionary<string, string> data, string path)
        {
            // A null path leaves the caller's dictionary untouched, while any later failure leaves
            // it already cleared.
            if(path == null)
                return false;

            data.Clear();

            string jsonString;
            try
            {
                jsonString = File.ReadAllText(path);
                 // The parsed dictionary replaces _settings wholesale, and a malformed file throws
                 // and is caught below.
                 _settings = JsonSerializer.Deserialize<Dictionary<string, string>>(jsonString);
            }            
            catch (System.Exception ex)
            {
                P1Infrastructure.Logging.Logger.LogError("Could not read import file. " + ex.Message);
                return false;
            }

            // Entries are copied only after both the read and the parse have succeeded.
            foreach (var setting in _settings)
            {
                data.Add(setting.Key, setting.Value);
            }
                        
            return true;
        }

        public bool ReadConfig(ref ConvertConfig data, string path)
        {
            if (path == null)
                return false;

            string jsonString;
            try
            {
                jsonString = File.ReadAllText(path);
                 // The caller's config is replaced only if Deserialize returns, so on a failure it
                 // keeps its earlier value.
                 data = ConvertConfig.Deserialize(jsonString);
            }            
            catch (System.Exception ex)
            {
                P1Infrastructure.Logging.Logger.LogError("Could not read import file. " + ex.Message);
                return false;
            }
                  
            return true;
        }
    }
}
