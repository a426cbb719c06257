/*
 * Builds an indented plain-text dump of an image file's metadata and publishes it through Info for
 * display. Setting FileName runs DumpMetaData, which opens the file with the image SDK and hands
 * each top-level IFD to DumpIfd. DumpIfd recurses into child IFDs before writing its own tags
 * through DumpTag. DumpTag adds decoded extras to the values: rational values in nested IFDs get a
 * decimal quotient, and selected top-level tags get their raw bytes read as numbers or as a
 * compression label. Toggling ShowType or ShowBlob rebuilds the whole text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Text;
using System.Text.RegularExpressions;
using Caliburn.Micro;
using InSight.Project;
using P1.ImageSdk;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;

namespace InSight.UiMain.UiImageInfoView
{
    class DumpMetaDataViewModel : UiWindow
    {
        public string CloseText { get; set; } = Strings.Lookup("Generic", "Close");

        private String _fileName = string.Empty;
        private String _info = string.Empty; // Raw data (metadata)

        /// <summary>
        /// Byte limit handed to GetTagValueAsString for every tag. ShowBlob switches it between 0
        /// and 8.
        /// </summary>
        private UInt32 _maxBytesInBlob = 0;
        private bool _showType = false;

        /// <summary>
        /// DumpIfd skips IFDs with these names entirely, together with their child IFDs and tags.
        /// Names are compared after NUL characters are stripped.
        /// </summary>
        private List<string> _excludedIfdList = new List<string>() { "ixdevik" };

        /// <summary>
        /// Maps the trimmed value text of tag 0x010E to a compression label. HandleSpecialCases
        /// uses it only when GetUBytes reports an error.
        /// </summary>
        private static Dictionary<String, String> Compressions = new Dictionary<String, String>() {
            { "-1", "Unknown" },
            { "0", "Raw" },
            { "3", "IIQ-L" },
            { "6", "IIQ-S" },
            { "7", "Raw 16bit" },
            { "8", "IIQ-L 16bit" },
            { "9", "IIQ-S 16bit" },
            { "10", "Raw 12bit" },
            { "11", "IIQ-L 12bit" },
            { "12", "IIQ-S 12bit" },
            { "20", "IIQ-LJ 16bit" },
            { "21", "IIQ-LJ 14bit" },
            { "22", "IIQ-LJ 12bit" },
            { "23", "IIQ-X 12bit" },
            { "24", "IIQ-X 14bit" },
            { "25", "IIQ-X 16bit" },
        };



        public DumpMetaDataViewModel(IPreviewKeyboardHandler keyboardHandler)
          : base("DumpMetaData", Strings.Lookup("Generic", "Image Meta Data"), keyboardHandler)
        {
        }

        public void OnOk()
        {
            TryCloseAsync();
        }

        public void OnCancel()
        {
            TryCloseAsync();
        }

        private void Initialize()
        {
            DumpMetaData();
        }

        protected override Task OnActivatedAsync(CancellationToken cancellationToken)

        {
            Logger.LogDebug("DumpMetaData is active");
            return Task.CompletedTask;
        }

        /// <summary>
        /// Meant for a ScrollViewer's Loaded event. It looks up the template part named Corner and,
        /// when one is found, paints it transparent.
        /// </summary>
        public void ScrollViewerLoaded(ScrollViewer source)
        {
            var corner = (Rectangle)source.Template.FindName("Corner", source);
            if (corner != null)
            {
                corner.Fill = Brushes.Transparent;
            }
        }

        /// <summary>
        /// Rebuilds Info from scratch, starting with the file name line. If the file does not
        /// exist, it returns before assigning Info, so the previous text stays. Any exception
        /// thrown while opening the file or walking its IFDs replaces Info with a warning message.
        /// </summary>
        private void DumpMetaData()
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendLine(FileName);
            try
            {
                String filename = FileName;
                if (!File.Exists(filename))
                    return;

                // The iterator is positioned with Begin before the IsLast/Next loop walks the
                // top-level IFDs.
                MetaListIterator iter = new MetaDataBase(new RawImage(filename)).GetIterator();
                iter.Begin();
                while (!iter.IsLast())
                {
                    DumpIfd(iter, ref sb, 1, string.Empty);
                    iter.Next();
                }

                // Info is assigned once, after the whole walk, so bindings see a single change per
                // rebuild.
                Info = sb.ToString();
            }
            catch (Exception ex)
            {
                String message = $"Unable to dump metadata. Exception: {ex.Message}";
                Logger.LogWarning(message);
                Info = message;
            }
        }

        /// <summary>
        /// Writes one IFD: a blank line, then its name, followed by a bracketed explanation when
        /// one is found. Level 1 means top level. Exceptions are logged and swallowed here, so a
        /// failing IFD stops only its own remaining output and the dump goes on with the next IFD.
        /// </summary>
        private void DumpIfd(MetaListIterator? iterator, ref StringBuilder data, int ifdLevel, string indent)
        {
            if (iterator == null)
                return;

            try
            {
                var ifdName = Zap0(iterator.GetName());
                if (_excludedIfdList.Contains(ifdName)) return;
                data.AppendLine("");

                var ifdExplanation = LookupIfdDescription(ifdName, ifdLevel);
                if (string.IsNullOrEmpty(ifdExplanation))
                    data.AppendLine($"{indent}{ifdName}");
                else
                    data.AppendLine($"{indent}{ifdName} [{ifdExplanation}]");

                var listIterator = iterator.GetListIterator()!;
                listIterator.Begin();
                while (!listIterator.IsLast())
                {
                    // Each nesting step raises the level by one and adds four spaces. For example,
                    // a child of a top-level IFD gets level 2 and indent "    ", and its tags get
                    // eight spaces.
                    DumpIfd(listIterator, ref data, (ifdLevel + 1), indent + "    ");
                    listIterator.Next();
                }

                // Tags come after all child IFDs, so a parent's own tags follow its nested
                // sections.
                var tagIterator = iterator.GetMetaDataIterator()!;
                tagIterator.Begin();
                while (!tagIterator.IsLast())
                {
                    DumpTag(tagIterator, ifdName, ifdLevel, ref data, indent + "    ");
                    tagIterator.Next();
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Unable to access MetaListIterator. Exception: {ex.Message}");
            }
        }

        /// <summary>
        /// Writes one tag line from the looked-up name column, an optional type padded to 14
        /// characters, and the value. Tags without an object are skipped. Values in nested IFDs go
        /// through rational decoding, and top-level values go through raw-byte decoding.
        /// </summary>
        private void DumpTag(MetaDataIterator? iterator, string ifdName, int ifdLevel, ref StringBuilder data, string indent)
        {
            if (iterator == null) return;

            String tagId = Zap0(iterator.GetName());
            var tagName = LookupName(ifdName, tagId);

            var tag = iterator.GetObject();
            if (tag == null)
                return;


            var tagValue = tag.GetTagValueAsString("error", _maxBytesInBlob);
            if (ifdLevel > 1)
                tagValue = HandleExifSpecialCases(tagValue, ifdName);
            else
                tagValue = HandleSpecialCases(tagValue!, ifdName, tagId, tag);

            if (_showType)
            {
                var tagType = tag.GetTagTypeAsString();
                data.AppendLine($"{indent}{tagName} {tagType,-14} {tagValue}");
            }
            else
                data.AppendLine($"{indent}{tagName} {tagValue}");
        }

        /// <summary>
        /// Takes the first pattern of two integers separated by a slash, each optionally negative.
        /// When both parse as long and the denominator is non-zero, it appends the quotient with
        /// three decimals. For example, "1/250" becomes "1/250 (0.004)" and "72/1" becomes "72/1
        /// (72.000)". A zero denominator or a number outside the long range leaves the value
        /// unchanged.
        /// </summary>
        private string? HandleExifSpecialCases(string? value, string ifdName)
        {
            Regex re = new Regex(@"([-]*\d+)/([-]*\d+)");
            var match = re.Match(value!);
            if (match.Success && match.Groups.Count == 3)
            {
                string left = match.Groups[1].Value, right = match.Groups[2].Value;
                if (long.TryParse(left, out long leftValue) && long.TryParse(right, out long rightValue))
                {
                    if (rightValue != 0)
                    {
                        var division = (double)leftValue / rightValue;
                        var divValue = division.ToString("F3");
                        return value + $" ({divValue})";
                    }
                }
            }
            return value;
        }

        /// <summary>
        /// For known top-level tag ids, this appends a number decoded from the tag's raw bytes with
        /// BitConverter, using the machine's byte order. A decode happens only when the byte count
        /// matches the type. Ids that are not listed, or a wrong length, return the value
        /// unchanged.
        /// </summary>
        private string? HandleSpecialCases(string value, string ifdName, string tagId, MetaObject? tag)
        {
            // Normalizes the id text. For example, "0x0000010e" uppercases to "0X0000010E", and
            // the replace turns it into "0x010E".
            var xtagId = tagId.ToUpper().Replace("0X0000", "0x");
            bool error = false;
            try
            {
                var dataRaw = tag.GetUBytes(ref error);
                // When the raw bytes cannot be read, only tag 0x010E can still be annotated,
                // through the Compressions table. Any other tag keeps its plain value.
                if (error)
                {
                    String? compression;
                    if (xtagId == "0x010E" && Compressions.TryGetValue(value.Trim(), out compression))
                    {
                        return value + " (" + compression + ")";
                    }

                    return value;
                }
                switch (xtagId)
                {
                    case "0x0500": // DarkCurrentPedestalWeiner
                    case "0x0501": // SurroundPedestalWeiner
                    case "0x0505": // NewNosePedestal
                        if (dataRaw!.Length == 8)
                        {
                            // The eight bytes are read as a double and shown with six decimals
                            // after the original text.
                            var tmpValue = BitConverter.ToDouble(dataRaw, 0);
                            return value + $" ({tmpValue.ToString("F6")})";
                        }
                        break;
                    case "0x0502": // VerticalStripingWeiner
                    case "0x0509": // RelativeExposureTime
                    case "0x050A": // Sensor temparature
                    case "0x054A": // NIRCalMean
                    case "0x050B": // ISO
                        if (dataRaw!.Length == 4)
                        {
                            // The four bytes are read as a float and shown with six decimals.
                            var tmpValue = BitConverter.ToSingle(dataRaw, 0);
                            return value + $" ({tmpValue.ToString("F6")})";
                        }
                        break;
                    case "0x0503": // FlatFieldGainMap address
                    case "0x050D": // FlatFieldWhiteGainMap address
                        if (dataRaw!.Length == 8)
                        {
                            // The eight bytes are read as an unsigned 64-bit integer.
                            var tmpValue = BitConverter.ToUInt64(dataRaw, 0);
                            return value + $" ({tmpValue.ToString()})";
                        }
                        break;
                    case "0x0504": // Reserved
                    case "0x0506": // PhotoIgnoreIndex
                    case "0x0507": // NewNoseState
                    case "0x0508": // ADCMode
                    case "0x050C": // ParentSensorID
                        if (dataRaw!.Length == 4)
                        {
                            // The four bytes are read as an unsigned 32-bit integer.
                            var tmpValue = BitConverter.ToUInt32(dataRaw, 0);
                            return value + $" ({tmpValue.ToString()})";
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Unable to convert meta data {xtagId}. Exception: {ex.Message}");
                // The rethrow makes DumpTag fail. DumpIfd's handler then stops writing the
                // remaining tags of that IFD.
                throw;
            }

            {
                return value;
            }
        }

        /// <summary>
        /// Removes every NUL character. Null stays null.
        /// </summary>
        private string? Zap0(string? str)
        {
            return str?.Replace("\0", "");
        }

        private void DumpObject(MetaObject? tag, ref StringBuilder data, string indent)
        {
            if (tag == null)
                return;

            var type = tag.GetType();
            data.AppendLine($"{indent}");
        }

        /// <summary>
        /// Builds the name column. When the IFD name is exactly tiff, exif, gps or ixdevik and the
        /// normalized id is in that IFD's table, it returns "(id) Name:" with the name part padded
        /// to 28 characters. Otherwise it returns the raw id plus a colon, left-aligned in 33
        /// characters.
        /// </summary>
        private string? LookupName(String ifdName, String id)
        {
            var xtagId = id.ToUpper().Replace("0X0000", "0x");
            Dictionary<String, String>? dict = null;
            switch (ifdName)
            {
                case ("ixdevik"):
                    dict = MetaDataTags.IxdeVikTags;
                    break;
                case ("exif"):
                    dict = MetaDataTags.ExifTags;
                    break;
                case ("gps"):
                    dict = MetaDataTags.GpsTags;
                    break;
                case "tiff":
                    dict = MetaDataTags.TiffTags;
                    break;
            }
            String? name;
            if (dict != null && dict.TryGetValue(xtagId, out name))
            {
                name += ":";
                return $"({xtagId}) {name,-28}";
            }

            id += ":";
            return $"{id,-33}";
        }

        /// <summary>
        /// Only nested IFDs (level above 1) are looked up, in ExifIdfExplanations. Top-level or
        /// unknown names return an empty string, which DumpIfd treats as having no explanation.
        /// </summary>
        private string? LookupIfdDescription(String? name, Int32 ifdLevel)
        {
            Dictionary<String, String>? dict = null;
            if (ifdLevel > 1)
                dict = MetaDataTags.ExifIdfExplanations;

            String? explanation;
            if (dict != null && dict.TryGetValue(name, out explanation))
            {
                return explanation;
            }

            return "";
        }

        public List<String> ExcludedIfdList
        {
            get { return _excludedIfdList; }
        }

        public string FileName
        {
            get
            {
                return _fileName;
            }
            set
            {
                // Set returns true only when the name actually changed, so assigning the same file
                // name again does not re-read the file.
                if (Set(ref _fileName, value))
                {
                    Initialize();
                }
            }
        }

        public string Info
        {
            get
            {
                return _info;
            }
            set
            {
                Set(ref _info, value);
            }
        }

        public bool ShowType
        {
            get => _showType;
            set
            {
                // The text is rebuilt on every assignment, even when the value did not change.
                Set(ref _showType, value);
                DumpMetaData();
            }
        }

        public bool ShowBlob
        {
            get { return _maxBytesInBlob == 0 ? false : true; }
            // The assigned value is ignored. Each assignment flips the limit between 0 and 8
            // bytes, and then the change is announced and the dump rebuilt.
            set
            {
                if (_maxBytesInBlob > 0)
                    _maxBytesInBlob = 0;
                else
                    _maxBytesInBlob = 8;
                NotifyOfPropertyChange(() => ShowBlob);
                DumpMetaData();
            }
        }

        /// <summary>
        /// Localized labels with a trailing colon.
        /// </summary>
        public string ShowTypeTitle
        {
            get { return Strings.Lookup("Generic", "Show Types") + ":"; }
        }

        public string ShowBlobTitle
        {
            get { return Strings.Lookup("Generic", "Show Blob") + ":"; }
        }

    }
}
