/*
 * Holds one DataEvent per image-adjustment setting, so each toggle, slider or mode has its own
 * named, observable value. The constructor is the only logic. It builds every event from a name
 * taken with nameof, a starting value and, for most numeric settings, a minimum and maximum read
 * from the matching ConvertConfig range; a few values are hard-coded instead. Every property is
 * assigned before the constructor returns, so callers can use any event right after construction,
 * and the public setters let other code swap an event object later.
 */
using System.Collections.Generic;
using System.Windows;

using P1.ImageSdk;
using P1Infrastructure.DataEvents;

namespace InSight.EventGroups
{
    /// <summary>
    /// EventGroup for all adjustment-related events. This group does not
    /// support persistence, since all changes are supposed to be handled by
    /// the in-memory file history.
    /// </summary>
    class AdjustmentsEventGroup
    {
        /// <summary>
        /// The toggle and the value are separate events. AutoExposure starts false, while Exposure
        /// starts at the configured range default.
        /// </summary>
        public DataEvent<bool> AutoExposure { get; set; }
        public DataEvent<float> Exposure { get; set; }

        public DataEvent<float> HighlightRecovery { get; set; }
        public DataEvent<float> ShadowRecovery { get; set; }

        public DataEvent<bool> WhiteBalancePicker { get; set; }

        public DataEvent<List<Point>> WhiteBalanceGainPoints { get; set; }
        /// <summary>
        /// The tuple elements are named so readers can use gainRed, gainGreen and gainBlue. The
        /// constructor assigns an unnamed (float, float, float) value, which is allowed because
        /// element names are not part of the tuple type.
        /// </summary>
        public DataEvent<(float gainRed, float gainGreen, float gainBlue)> WhiteBalanceGainValue { get; set; }

        public DataEvent<float> AerialDehazing { get; set; }

        public DataEvent<float> Brightness { get; set; }
        public DataEvent<bool> ChromaticAberration { get; set; }
        public DataEvent<float> ClarityFactor { get; set; }
        public DataEvent<ClarityMethod> ClarityMethod { get; set; }
        public DataEvent<float> ColorNoiseReduction { get; set; }
        public DataEvent<float> Contrast { get; set; }
        public DataEvent<bool> ColorAntiAliasingEnabled { get; set; }
        public DataEvent<DualExposureOutput> DualExposureOutput { get; set; }
        public DataEvent<float> Gain { get; set; }
        public DataEvent<bool> GeometricCalibrationEnabled { get; set; }
        public DataEvent<bool> GeometricCalibrationCompensationEnabled { get; set; }
        public DataEvent<float> HaloSuppressionAmount { get; set; }
        public DataEvent<bool> LightFalloffCorrectionEnabled { get; set; }
        public DataEvent<float> LuminanceNoiseReduction { get; set; }
        public DataEvent<bool> NoiseReductionSinglePixel { get; set; }
        public DataEvent<OrientationMode> Orientation { get; set; }
        /// <summary>
        /// Scale is the only double-valued event; every other numeric adjustment here uses float.
        /// </summary>
        public DataEvent<double> Scale { get; set; }
        public DataEvent<float> Saturation { get; set; }
        public DataEvent<bool> Sharpening { get; set; }
        public DataEvent<float> SharpeningAmount { get; set; }
        public DataEvent<float> SharpeningRadius { get; set; }
        public DataEvent<float> SharpeningThreshold { get; set; }
        public DataEvent<WhiteBalanceMode> WhiteBalanceMode { get; set; }

        public DataEvent<bool> EnableLinearPath { get; set; }
        public DataEvent<LinearPathType> LinearPathType { get; set; }

        public DataEvent<float> WhiteLevelRed { get; set; }
        public DataEvent<float> WhiteLevelGreen { get; set; }
        public DataEvent<float> WhiteLevelBlue { get; set; }

        public DataEvent<float> MidtoneLevelRed { get; set; }
        public DataEvent<float> MidtoneLevelGreen { get; set; }
        public DataEvent<float> MidtoneLevelBlue { get; set; }

        public DataEvent<float> BlackLevelRed { get; set; }
        public DataEvent<float> BlackLevelGreen { get; set; }
        public DataEvent<float> BlackLevelBlue { get; set; }

        public DataEvent<string> ColorProfileFile { get; set; }
        public DataEvent<string> FilmCurveFile { get; set; }

        public DataEvent<bool> CancelEvent { get; set; }

        /// <summary>
        /// No assignment reads another event, so the order of the statements below does not matter.
        /// Because the names come from nameof, renaming a property also changes the name its event
        /// is created with.
        /// </summary>
        public AdjustmentsEventGroup()
        {
            AutoExposure = new DataEvent<bool>(nameof(AutoExposure), false);
            // DefaultValue is nullable. GetValueOrDefault turns a missing default into 0, so
            // Exposure would start at 0 instead of throwing, while the min and max are passed
            // unchanged. Every ConvertConfig-backed event below repeats this pattern.
            Exposure = new DataEvent<float>(
                nameof(Exposure),
                ConvertConfig.ExposureRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.ExposureRange.MinValue,
                ConvertConfig.ExposureRange.MaxValue);
            HighlightRecovery = new DataEvent<float>(
                nameof(HighlightRecovery),
                ConvertConfig.HighlightRecoveryRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.HighlightRecoveryRange.MinValue,
                ConvertConfig.HighlightRecoveryRange.MaxValue);
            ShadowRecovery = new DataEvent<float>(
                nameof(ShadowRecovery),
                ConvertConfig.ShadowRecoveryRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.ShadowRecoveryRange.MinValue,
                ConvertConfig.ShadowRecoveryRange.MaxValue);
            WhiteBalancePicker = new DataEvent<bool>(nameof(WhiteBalancePicker), false);

            // The gain points start as an empty list.
            var points = new List<Point>();
            WhiteBalanceGainPoints = new DataEvent<List<Point>>(nameof(WhiteBalanceGainPoints), points);
            // The starting gains are fixed literals rather than ConvertConfig values. Unlike most
            // float events, this one gets no minimum or maximum.
            WhiteBalanceGainValue = new DataEvent<(float, float, float)>(nameof(WhiteBalanceGainValue), (3.32748f, 1f, 1.51088f));

            AerialDehazing = new DataEvent<float>(
                nameof(AerialDehazing),
                ConvertConfig.AerialDehazingAmountRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.AerialDehazingAmountRange.MinValue,
                ConvertConfig.AerialDehazingAmountRange.MaxValue);

            Brightness = new DataEvent<float>(
                nameof(Brightness),
                ConvertConfig.BrightnessRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.BrightnessRange.MinValue,
                ConvertConfig.BrightnessRange.MaxValue);

            ChromaticAberration = new DataEvent<bool>(nameof(ChromaticAberration), false);
            ClarityFactor = new DataEvent<float>(
                nameof(ClarityFactor),
                ConvertConfig.ClarityFactorRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.ClarityFactorRange.MinValue,
                ConvertConfig.ClarityFactorRange.MaxValue);
            // The ClarityMethodRange values are numeric, so the default, min and max are each cast
            // to the enum. If the range has no default, the cast of 0 becomes the starting method.
            ClarityMethod = new DataEvent<ClarityMethod>(
                nameof(ClarityMethod),
                (ClarityMethod)ConvertConfig.ClarityMethodRange.DefaultValue.GetValueOrDefault(),
                (ClarityMethod)ConvertConfig.ClarityMethodRange.MinValue,
                (ClarityMethod)ConvertConfig.ClarityMethodRange.MaxValue);
            ColorNoiseReduction = new DataEvent<float>(
                nameof(ColorNoiseReduction),
                ConvertConfig.ColorNoiseReductionAmountRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.ColorNoiseReductionAmountRange.MinValue,
                ConvertConfig.ColorNoiseReductionAmountRange.MaxValue);
            Contrast = new DataEvent<float>(
                nameof(Contrast),
                ConvertConfig.ContrastRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.ContrastRange.MinValue,
                ConvertConfig.ContrastRange.MaxValue);
            ColorAntiAliasingEnabled = new DataEvent<bool>(nameof(ColorAntiAliasingEnabled), false);
            // The enum value is qualified with P1.ImageSdk because, inside this class, the simple
            // name DualExposureOutput refers to the property, not the enum type. WhiteBalanceMode
            // and LinearPathType below are qualified for the same reason.
            DualExposureOutput = new DataEvent<DualExposureOutput>(nameof(DualExposureOutput), P1.ImageSdk.DualExposureOutput.DualExposure);
            // Gain does not use ConvertConfig. It starts at 1 and is given a range from 0 to 10.
            Gain = new DataEvent<float>(nameof(Gain), 1F, 0.0F, 10.0F);
            GeometricCalibrationEnabled = new DataEvent<bool>(nameof(GeometricCalibrationEnabled), false);
            GeometricCalibrationCompensationEnabled = new DataEvent<bool>(nameof(GeometricCalibrationCompensationEnabled), false);
            HaloSuppressionAmount = new DataEvent<float>(
                nameof(HaloSuppressionAmount),
                ConvertConfig.HaloSuppressionAmountRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.HaloSuppressionAmountRange.MinValue,
                ConvertConfig.HaloSuppressionAmountRange.MaxValue);
            // This is the only boolean event in the group that starts true; all the other toggles
            // start false.
            LightFalloffCorrectionEnabled = new DataEvent<bool>(nameof(LightFalloffCorrectionEnabled), true);
            LuminanceNoiseReduction = new DataEvent<float>(
                nameof(LuminanceNoiseReduction),
                ConvertConfig.LuminanceNoiseReductionAmountRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.LuminanceNoiseReductionAmountRange.MinValue,
                ConvertConfig.LuminanceNoiseReductionAmountRange.MaxValue);
            NoiseReductionSinglePixel = new DataEvent<bool>(nameof(NoiseReductionSinglePixel), false);
            // The starting value is a cast of -2. The unchecked context lets the constant compile
            // even if the enum's underlying type cannot hold it, and the result need not be a
            // named OrientationMode member. Code that reads this event should not assume the value
            // is a defined member.
            Orientation = new DataEvent<OrientationMode>(nameof(Orientation), unchecked((OrientationMode)(-2)));
            // The range runs from 0.01 to 1.0 and the default sits at its upper end, so the
            // allowed values go down from 1.0 and never above it.
            Scale = new DataEvent<double>(
                nameof(Scale),
                1.0,
                0.01,
                1.0);
            Saturation = new DataEvent<float>(
                nameof(Saturation),
                ConvertConfig.SaturationRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.SaturationRange.MinValue,
                ConvertConfig.SaturationRange.MaxValue);

            Sharpening = new DataEvent<bool>(nameof(Sharpening), false);
            SharpeningAmount = new DataEvent<float>(
                nameof(SharpeningAmount),
                ConvertConfig.SharpeningAmountRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.SharpeningAmountRange.MinValue,
                ConvertConfig.SharpeningAmountRange.MaxValue);
            SharpeningRadius = new DataEvent<float>(
                nameof(SharpeningRadius),
                ConvertConfig.SharpeningRadiusRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.SharpeningRadiusRange.MinValue,
                ConvertConfig.SharpeningRadiusRange.MaxValue);
            SharpeningThreshold = new DataEvent<float>(
                nameof(SharpeningThreshold),
                ConvertConfig.SharpeningThresholdRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.SharpeningThresholdRange.MinValue,
                ConvertConfig.SharpeningThresholdRange.MaxValue);
            // White balance starts in the Auto mode of the SDK enum.
            WhiteBalanceMode = new DataEvent<WhiteBalanceMode>(nameof(WhiteBalanceMode), P1.ImageSdk.WhiteBalanceMode.Auto);

            // The linear path starts disabled, but LinearPathType still has a default of
            // OneChannelAll, so the type holds a valid value whenever the path is switched on.
            EnableLinearPath = new DataEvent<bool>(nameof(EnableLinearPath), false);
            LinearPathType = new DataEvent<LinearPathType>(nameof(LinearPathType), P1.ImageSdk.LinearPathType.OneChannelAll);
            // All three white-level channels read WhiteLevelRange, yet each gets its own event, so
            // the red, green and blue levels can change independently. The midtone and black
            // levels below follow the same pattern with their own shared ranges.
            WhiteLevelRed = new DataEvent<float>(
                nameof(WhiteLevelRed),
                ConvertConfig.WhiteLevelRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.WhiteLevelRange.MinValue,
                ConvertConfig.WhiteLevelRange.MaxValue);
            WhiteLevelGreen = new DataEvent<float>(
                nameof(WhiteLevelGreen),
                ConvertConfig.WhiteLevelRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.WhiteLevelRange.MinValue,
                ConvertConfig.WhiteLevelRange.MaxValue);
            WhiteLevelBlue = new DataEvent<float>(
                nameof(WhiteLevelBlue),
                ConvertConfig.WhiteLevelRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.WhiteLevelRange.MinValue,
                ConvertConfig.WhiteLevelRange.MaxValue);

            MidtoneLevelRed = new DataEvent<float>(
                nameof(MidtoneLevelRed),
                ConvertConfig.MidtoneLevelRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.MidtoneLevelRange.MinValue,
                ConvertConfig.MidtoneLevelRange.MaxValue);
            MidtoneLevelGreen = new DataEvent<float>(
                nameof(MidtoneLevelGreen),
                ConvertConfig.MidtoneLevelRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.MidtoneLevelRange.MinValue,
                ConvertConfig.MidtoneLevelRange.MaxValue);
            MidtoneLevelBlue = new DataEvent<float>(
                nameof(MidtoneLevelBlue),
                ConvertConfig.MidtoneLevelRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.MidtoneLevelRange.MinValue,
                ConvertConfig.MidtoneLevelRange.MaxValue);

            BlackLevelRed = new DataEvent<float>(
                nameof(BlackLevelRed),
                ConvertConfig.BlackLevelRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.BlackLevelRange.MinValue,
                ConvertConfig.BlackLevelRange.MaxValue);
            BlackLevelGreen = new DataEvent<float>(
                nameof(BlackLevelGreen),
                ConvertConfig.BlackLevelRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.BlackLevelRange.MinValue,
                ConvertConfig.BlackLevelRange.MaxValue);
            BlackLevelBlue = new DataEvent<float>(
                nameof(BlackLevelBlue),
                ConvertConfig.BlackLevelRange.DefaultValue.GetValueOrDefault(),
                ConvertConfig.BlackLevelRange.MinValue,
                ConvertConfig.BlackLevelRange.MaxValue);

            ColorProfileFile = new DataEvent<string>(nameof(ColorProfileFile), string.Empty);
            FilmCurveFile = new DataEvent<string>(nameof(FilmCurveFile), string.Empty);
            CancelEvent = new DataEvent<bool>(nameof(CancelEvent), false);
        }
    }
}
