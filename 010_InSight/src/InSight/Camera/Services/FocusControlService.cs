/*
 * Reads and writes the camera's focus-drive properties through the camera SDK: encoder counts and
 * focus distances, for both the commanded target and the motor's current position. The class holds
 * no state, and each call reads fresh from camera.Camera by casting a PropertyId to uint. Every
 * method catches all exceptions and returns 0, false or a zeroed tuple instead, so callers cannot
 * tell a failed read from a real zero. The distance range getters check that the property has a
 * range, but they take the bounds from the autofocus min/max distance properties through
 * GetDistanceMin and GetDistanceMax. IsAvailable reports whether all four focus-drive properties
 * are present and enabled.
 */
namespace InSight.Camera.Services;

using InSight.Camera.Alarms;

/// <summary>
/// Service for FOCUS_DRIVE_* properties: encoder/distance commanded (target) vs current.
/// These are physical focus motor values.
/// </summary>
public class FocusControlService
{
    /// <summary>
    /// Check if the focus motor used for FOCUS_DRIVE_* is available on the camera.
    /// </summary>
    /// <param name="camera">Camera to verify</param>
    /// <returns>True if FOCUS_DRIVE_* encoder/distance properties are available</returns>
    public bool IsAvailable(CameraProxy camera)
    {
        // All four properties must pass, and the first one that is missing or disabled returns
        // false without checking the rest.
        if (!VerifyProperty(camera, CameraDefinitions.PropertyId.FocusDriveDistanceCurrent)) return false;
        if (!VerifyProperty(camera, CameraDefinitions.PropertyId.FocusDriveDistanceTarget)) return false;
        if (!VerifyProperty(camera, CameraDefinitions.PropertyId.FocusDriveEncoderCurrentValue)) return false;
        if (!VerifyProperty(camera, CameraDefinitions.PropertyId.FocusDriveEncoderTarget)) return false;

        return true;
    }

    /// <summary>
    /// Returns true only when the SDK gives back a spec whose Enabled flag is set; a null spec or
    /// any exception from the lookup counts as unavailable.
    /// </summary>
    private bool VerifyProperty(CameraProxy camera, CameraDefinitions.PropertyId propertyId)
    {
        try
        {
            P1.CameraSdk.PropertySpec? spec = camera.Camera.PropertySpec((uint)propertyId);
            if (spec == null)
                return false;

            return spec.Enabled;
        }
        catch (Exception)
        {
            return false;
        }
    }

    #region Getters - Min/Max/Current

    /// <summary>
    /// Get current encoder and its min/max values
    /// </summary>
    public (uint Min, uint Max, uint Current) GetMinMaxCurrentEncoder(CameraProxy camera)
    {
        try
        {
            P1.CameraSdk.PropertySpec? spec = camera.Camera.PropertySpec((uint)CameraDefinitions.PropertyId.FocusDriveEncoderCurrentValue);
            if (spec != null)
            {
                // These stay 0 when the value has no integer, which gives (0,0,0). A value with no
                // range gives (0,0,current).
                uint min = 0, max = 0, current = 0;
                if (spec.Value.IntValue.HasValue)
                {
                    // In an unchecked context a negative SDK integer wraps, so -1 would read as
                    // 4294967295.
                    current = (uint)spec.Value.IntValue.Value;
                    if (spec.Range != null)
                    {
                        // If the range bounds carry no integer, Nullable.Value throws
                        // InvalidOperationException, and the catch turns that into (0,0,0).
                        min = (uint)spec.Range.Min.IntValue.Value;
                        max = (uint)spec.Range.Max.IntValue.Value;
                    }
                }
                return (min, max, current);
            }
            return (0, 0, 0);
        }
        catch (Exception)
        {
            return (0, 0, 0);
        }
    }

    /// <summary>
    /// Get current distance and its min/max values (includes infinity)
    /// </summary>
    public (double Min, double Max, double Current) GetMinMaxCurrentDistance(CameraProxy camera)
    {
        try
        {
            P1.CameraSdk.PropertySpec? spec = camera.Camera.PropertySpec((uint)CameraDefinitions.PropertyId.FocusDriveDistanceCurrent);
            if (spec != null)
            {
                double min = 0, max = 0, current = 0;
                // A missing float gives (0,0,0), and a float with no range gives (0,0,current).
                if (spec.Value.FloatValue.HasValue)
                {
                    current = spec.Value.FloatValue.Value;
                    if (spec.Range != null)
                    {
                        // The spec's own range is used only as a gate; the bounds come from the
                        // autofocus distance properties, and the max may be positive infinity.
                        min = GetDistanceMin(camera);
                        max = GetDistanceMax(camera);
                    }
                }
                return (min, max, current);
            }
            return (0, 0, 0);
        }
        catch (Exception)
        {
            return (0, 0, 0);
        }
    }

    /// <summary>
    /// Get target encoder and its min/max values
    /// </summary>
    public (uint Min, uint Max, uint Target) GetMinMaxTargetEncoder(CameraProxy camera)
    {
        try
        {
            P1.CameraSdk.PropertySpec? spec = camera.Camera.PropertySpec((uint)CameraDefinitions.PropertyId.FocusDriveEncoderTarget);
            if (spec != null)
            {
                uint min = 0, max = 0, target = 0;
                if (spec.Value.IntValue.HasValue)
                {
                    target = (uint)spec.Value.IntValue.Value;
                    if (spec.Range != null)
                    {
                        min = (uint)spec.Range.Min.IntValue.Value;
                        max = (uint)spec.Range.Max.IntValue.Value;
                    }
                }
                return (min, max, target);
            }
            return (0, 0, 0);
        }
        catch (Exception)
        {
            return (0, 0, 0);
        }
    }

    /// <summary>
    /// Get target distance and its min/max values
    /// </summary>
    public (double Min, double Max, double Target) GetMinMaxTargetDistance(CameraProxy camera)
    {
        try
        {
            P1.CameraSdk.PropertySpec? spec = camera.Camera.PropertySpec((uint)CameraDefinitions.PropertyId.FocusDriveDistanceTarget);
            if (spec != null)
            {
                double min = 0, max = 0, target = 0;
                // Same flow as the current-distance getter, but it reads the target property, so
                // min and max come from the same autofocus bounds.
                if (spec.Value.FloatValue.HasValue)
                {
                    target = spec.Value.FloatValue.Value;
                    if (spec.Range != null)
                    {
                        min = GetDistanceMin(camera);
                        max = GetDistanceMax(camera);
                    }
                }
                return (min, max, target);
            }
            return (0, 0, 0);
        }
        catch (Exception)
        {
            return (0, 0, 0);
        }
    }

    #endregion

    #region Setters/Getters for encoder and distance values

    /// <summary>
    /// Set target encoder value
    /// </summary>
    public bool SetEncoderTarget(CameraProxy camera, uint target)
    {
        try
        {
            // Reads the existing value object, changes only its integer and writes it back, so any
            // other fields of the value are sent back unchanged.
            P1.CameraSdk.PropertyValue valueSpec = camera.Camera.Property((uint)CameraDefinitions.PropertyId.FocusDriveEncoderTarget);
            if (valueSpec != null)
            {
                // In an unchecked context a target above int.MaxValue wraps, so 3000000000 is sent
                // as -1294967296.
                valueSpec.IntValue = (int)target;
                camera.Camera.SetProperty((uint)CameraDefinitions.PropertyId.FocusDriveEncoderTarget, valueSpec);
                // True only means SetProperty returned without throwing; it does not show that the
                // motor moved or reached the target.
                return true;
            }
            return false;
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// Get target encoder value
    /// </summary>
    public uint GetEncoderTarget(CameraProxy camera)
    {
        try
        {
            P1.CameraSdk.PropertyValue valueSpec = camera.Camera.Property((uint)CameraDefinitions.PropertyId.FocusDriveEncoderTarget);
            if (valueSpec != null)
            {
                // A value with no integer reads as 0, the same as a real target of 0.
                return (uint)(valueSpec.IntValue ?? 0);
            }
            return 0;
        }
        catch (Exception)
        {
            return 0;
        }
    }

    /// <summary>
    /// Get current encoder value
    /// </summary>
    public int GetEncoderCurrent(CameraProxy camera)
    {
        try
        {
            P1.CameraSdk.PropertyValue valueSpec = camera.Camera.Property((uint)CameraDefinitions.PropertyId.FocusDriveEncoderCurrentValue);
            if (valueSpec != null)
            {
                // Unlike GetEncoderTarget, this returns a signed int, so negative SDK values pass
                // through as they are.
                return (int)(valueSpec.IntValue ?? 0);
            }
            return 0;
        }
        catch (Exception)
        {
            return 0;
        }
    }

    /// <summary>
    /// Get target distance value
    /// </summary>
    public double GetDistanceTarget(CameraProxy camera)
    {
        try
        {
            P1.CameraSdk.PropertyValue valueSpec = camera.Camera.Property((uint)CameraDefinitions.PropertyId.FocusDriveDistanceTarget);
            if (valueSpec != null)
            {
                if (valueSpec.FloatValue != null)
                {
                    // A value with no float, a null value and an exception all return 0.0.
                    return valueSpec.FloatValue.Value;
                }
            }
            return 0.0;
        }
        catch (Exception)
        {
            return 0.0;
        }
    }

    /// <summary>
    /// Get current distance value
    /// </summary>
    public double GetDistanceCurrent(CameraProxy camera)
    {
        try
        {
            P1.CameraSdk.PropertyValue valueSpec = camera.Camera.Property((uint)CameraDefinitions.PropertyId.FocusDriveDistanceCurrent);
            if (valueSpec != null)
            {
                if (valueSpec.FloatValue != null)
                {
                    return valueSpec.FloatValue.Value;
                }
            }
            return 0.0;
        }
        catch (Exception)
        {
            return 0.0;
        }
    }

    /// <summary>
    /// Get distance minimum value
    /// </summary>
    public double GetDistanceMin(CameraProxy camera)
    {
        try
        {
            // The minimum comes from the autofocus minimum distance property, not from a
            // focus-drive property.
            P1.CameraSdk.PropertyValue valueSpec = camera.Camera.Property((uint)CameraDefinitions.PropertyId.AutoFocusMinDistance);
            if (valueSpec != null)
            {
                if (valueSpec.FloatValue != null)
                {
                    return valueSpec.FloatValue.Value;
                }
            }
            return 0.0;
        }
        catch (Exception)
        {
            return 0.0;
        }
    }

    /// <summary>
    /// Get distance maximum value
    /// </summary>
    public double GetDistanceMax(CameraProxy camera)
    {
        try
        {
            P1.CameraSdk.PropertyValue valueSpec = camera.Camera.Property((uint)CameraDefinitions.PropertyId.AutoFocusMaxDistance);
            if (valueSpec != null)
            {
                if (valueSpec.FloatValue != null)
                {
                    // Handle infinity convention (values above 999.9 mean infinity)
                    if (valueSpec.FloatValue.Value > 999.9)
                    {
                        // For example, 1000.0 becomes positive infinity, while 999.9 itself is
                        // returned unchanged.
                        return double.PositiveInfinity;
                    }
                    return valueSpec.FloatValue.Value;
                }
            }
            return 0.0;
        }
        catch (Exception)
        {
            return 0.0;
        }
    }

    #endregion

    /// <summary>
    /// Get encoder difference (target - current)
    /// </summary>
    public int GetEncoderDifference(CameraProxy camera)
    {
        try
        {
            // Each side defaults to 0 when it cannot be read. For example, if the target is
            // missing and the current count is 120, the result is -120.
            int target = 0;
            int current = 0;

            P1.CameraSdk.PropertyValue valueSpec = camera.Camera.Property((uint)CameraDefinitions.PropertyId.FocusDriveEncoderTarget);
            if (valueSpec != null)
            {
                if (valueSpec.IntValue != null)
                {
                    target = (int)valueSpec.IntValue.Value;
                }
            }

            valueSpec = camera.Camera.Property((uint)CameraDefinitions.PropertyId.FocusDriveEncoderCurrentValue);
            if (valueSpec != null)
            {
                if (valueSpec.IntValue != null)
                {
                    current = (int)valueSpec.IntValue.Value;
                }
            }

            // For example, target 500 and current 380 give 120; a positive result means the target
            // lies above the current count.
            return target - current;
        }
        catch (Exception)
        {
            // A failed read of either property returns 0, which looks the same as "already at
            // target".
            return 0;
        }
    }
}
