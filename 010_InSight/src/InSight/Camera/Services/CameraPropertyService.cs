using System;

namespace InSight.Camera.Services
{
    /// <summary>
    /// Service for handling camera property operations
    /// </summary>
    public class CameraPropertyService
    {
        /// <summary>
        /// Gets a string property value from the camera
        /// </summary>
        /// <param name="camera">The camera proxy</param>
        /// <param name="propertyId">The property ID to get</param>
        /// <param name="value">Receives the property value</param>
        /// <returns>True if successful, false otherwise</returns>
        public bool GetStringProperty(CameraProxy camera, uint propertyId, ref string value)
        {
            if (camera == null) throw new ArgumentNullException(nameof(camera));

            try
            {
                var property = camera.Camera.Property(propertyId);
                if (property != null)
                {
                    if (property.StringValue != null)
                    {
                        value = property.StringValue;
                    }
                    return true;
                }
            }
            catch (Exception)
            {
                // Property might not exist or might be unsupported
            }

            return false;
        }

        /// <summary>
        /// Sets a string property value in the camera
        /// </summary>
        /// <param name="camera">The camera proxy</param>
        /// <param name="propertyId">The property ID to set</param>
        /// <param name="value">The value to set</param>
        /// <returns>True if successful, false otherwise</returns>
        public bool SetStringProperty(CameraProxy camera, uint propertyId, string value)
        {
            if (camera == null) throw new ArgumentNullException(nameof(camera));

            try
            {
                var property = camera.Camera.Property(propertyId);
                if (property != null)
                {
                    property.StringValue = value;
                    camera.Camera.SetProperty(propertyId, property);
                    return true;
                }
            }
            catch (Exception)
            {
                // Property might not exist or might be unsupported
            }

            return false;
        }

        /// <summary>
        /// Gets an integer property value from the camera
        /// </summary>
        /// <param name="camera">The camera proxy</param>
        /// <param name="propertyId">The property ID to get</param>
        /// <param name="value">Receives the property value</param>
        /// <returns>True if successful, false otherwise</returns>
        public bool GetIntProperty(CameraProxy camera, uint propertyId, ref int value)
        {
            if (camera == null) throw new ArgumentNullException(nameof(camera));

            try
            {
                var property = camera.Camera.Property(propertyId);
                if (property != null && property.IntValue != null)
                {
                    value = (int)property.IntValue.Value;
                    return true;
                }
            }
            catch (Exception)
            {
                // Property might not exist or might be unsupported
            }

            return false;
        }

        /// <summary>
        /// Sets an integer property value in the camera
        /// </summary>
        /// <param name="camera">The camera proxy</param>
        /// <param name="propertyId">The property ID to set</param>
        /// <param name="value">The value to set</param>
        /// <returns>True if successful, false otherwise</returns>
        public bool SetIntProperty(CameraProxy camera, uint propertyId, int value)
        {
            if (camera == null) throw new ArgumentNullException(nameof(camera));

            try
            {
                var property = camera.Camera.Property(propertyId);
                if (property != null)
                {
                    property.IntValue = value;
                    camera.Camera.SetProperty(propertyId, property);
                    return true;
                }
            }
            catch (Exception)
            {
                // Property might not exist or might be unsupported
            }

            return false;
        }
    }
}
