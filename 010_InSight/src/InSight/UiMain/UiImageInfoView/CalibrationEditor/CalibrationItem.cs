/*
 * Editable, bindable wrapper around one GeometricCalibration. Each numeric parameter is exposed as
 * a string: the getter formats the stored double, and the setter parses text back, keeping the old
 * number when parsing fails. The setter then writes straight into the wrapped object, notifies and
 * marks the item dirty. Orientation is shown as a degree label mapped through a fixed table.
 * Setting IsDirty to true raises OnDirty, which the editor window uses to set its own unsaved
 * flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using InSight.Calibrations;
using Caliburn.Micro;

namespace InSight.UiMain.UiImageInfoView.CalibrationEditor
{
    class CalibrationItem : PropertyChangedBase
    {
        /// <summary>
        /// Edited in place; the editor hands this object to the calibration manager on save.
        /// </summary>
        public GeometricCalibration Calibration { get; }
        /// <summary>
        /// Raised on every assignment of true to IsDirty, repeated ones included, and never on
        /// false.
        /// </summary>
        public event Action OnDirty;

        public string SerialNumber
        {
            get { return Calibration.SerialNumber; }
            set
            {
                Calibration.SerialNumber = value;
                NotifyOfPropertyChange(nameof(SerialNumber));
                // Every setter marks the item dirty, even when the new value equals the old one.
                IsDirty = true;
            }
        }

        public string PixelSize
        {
            get { return Double2String(Calibration.PixelSize); }
            set
            {
                // Unparseable text keeps the current number, yet the item is still marked dirty,
                // and the getter then shows the old value again; the same applies to each
                // parameter below.
                double val = String2Double(value, Calibration.PixelSize);
                Calibration.PixelSize = val;
                NotifyOfPropertyChange(nameof(PixelSize));
                IsDirty = true;
            }
        }

        public string FocalLength
        {
            get { return Double2String(Calibration.FocalLength); }
            set
            {
                double val = String2Double(value, Calibration.FocalLength);
                Calibration.FocalLength = val;
                NotifyOfPropertyChange(nameof(FocalLength));
                IsDirty = true;
            }
        }

        public string XP
        {
            get { return Double2String(Calibration.XP); }
            set
            {
                double val = String2Double(value, Calibration.XP);
                Calibration.XP = val;
                NotifyOfPropertyChange(nameof(XP));
                IsDirty = true;
            }
        }

        public string YP
        {
            get { return Double2String(Calibration.YP); }
            set
            {
                double val = String2Double(value, Calibration.YP);
                Calibration.YP = val;
                NotifyOfPropertyChange(nameof(YP));
                IsDirty = true;
            }
        }

        public string K1
        {
            get { return Double2String(Calibration.K1); }
            set
            {
                double val = String2Double(value, Calibration.K1);
                Calibration.K1 = val;
                NotifyOfPropertyChange(nameof(K1));
                IsDirty = true;
            }
        }

        public string K2
        {
            get { return Double2String(Calibration.K2); }
            set
            {
                double val = String2Double(value, Calibration.K2);
                Calibration.K2 = val;
                NotifyOfPropertyChange(nameof(K2));
                IsDirty = true;
            }
        }

        public string K3
        {
            get { return Double2String(Calibration.K3); }
            set
            {
                double val = String2Double(value, Calibration.K3);
                Calibration.K3 = val;
                NotifyOfPropertyChange(nameof(K3));
                IsDirty = true;
            }
        }

        public string P1
        {
            get { return Double2String(Calibration.P1); }
            set
            {
                double val = String2Double(value, Calibration.P1);
                Calibration.P1 = val;
                NotifyOfPropertyChange(nameof(P1));
                IsDirty = true;
            }
        }

        public string P2
        {
            get { return Double2String(Calibration.P2); }
            set
            {
                double val = String2Double(value, Calibration.P2);
                Calibration.P2 = val;
                NotifyOfPropertyChange(nameof(P2));
                IsDirty = true;
            }
        }

        public string B1
        {
            get { return Double2String(Calibration.B1); }
            set
            {
                double val = String2Double(value, Calibration.B1);
                Calibration.B1 = val;
                NotifyOfPropertyChange(nameof(B1));
                IsDirty = true;
            }
        }

        public string B2
        {
            get { return Double2String(Calibration.B2); }
            set
            {
                double val = String2Double(value, Calibration.B2);
                Calibration.B2 = val;
                NotifyOfPropertyChange(nameof(B2));
                IsDirty = true;
            }
        }

        private bool _isDirty;

        /// <summary>
        /// Maps display labels to degrees and supplies OrientationOptions.
        /// </summary>
        private Dictionary<string, int> _orientationTable = new Dictionary<string, int>
        {
            { "0 deg", 0 },
            { "90 deg", 90 },
            { "180 deg", 180 },
            { "270 deg", 270 }
        };

        public string Orientation
        {
            // A stored angle not in the table yields null, since FirstOrDefault returns a default
            // pair.
            get { return _orientationTable.FirstOrDefault(i => i.Value == Calibration.Orientation).Key; }
            set
            {
                // An unknown label changes nothing, but the property still notifies and marks the
                // item dirty.
                foreach (var item in _orientationTable)
                {
                    if (item.Key == value)
                    {
                        Calibration.Orientation = item.Value;
                    }
                }
                NotifyOfPropertyChange(nameof(Orientation));
                IsDirty = true;
            }
        }

        /// <summary>
        /// Builds a new list from the table's keys on each read.
        /// </summary>
        public List<string> OrientationOptions => _orientationTable.Keys.Select(v => v.ToString()).ToList();

        public bool IsDirty
        {
            get { return _isDirty; }
            set
            {
                // Set notifies only on a real change, but OnDirty fires on every true assignment;
                // false never notifies the editor.
                Set(ref _isDirty, value);
                if (value)
                    OnDirty?.Invoke();
            }
        }

        public CalibrationItem(GeometricCalibration calibration)
        {
            Calibration = calibration;
        }


        /// <summary>
        /// Parses with the current culture; any failure, including null or empty text, returns the
        /// fallback.
        /// </summary>
        private double String2Double(string text, double defaultValue)
        {
            if (double.TryParse(text, out double value))
            {
                return value;
            }
            else
            {
                return defaultValue;
            }
        }

        private string Double2String(double value)
        {
            // Zero prints as "0"; magnitudes below 0.001 use five-decimal scientific notation,
            // e.g. 0.0000123 gives "1.23000E-5"; all others use five fixed decimals, e.g.
            // 12.3456789 gives "12.34568". Without the scientific branch such small terms would
            // print as 0.00000.
            if (value == 0)
                return "0";
            else if (Math.Abs(value) < 0.001)
                return value.ToString("0.00000E0");
            else
                return value.ToString("F5");
        }
    }
}
