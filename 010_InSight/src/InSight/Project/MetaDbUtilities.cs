/*
 * Reads tag values out of a P1.ImageSdk metadata database and turns them into display strings or
 * typed numbers. Each lookup by tag id first checks that the tag exists, then fetches the object
 * and keeps it only if IsValid reports true. Any exception along the way is logged as a warning
 * and turned into a fallback value instead of being rethrown. The string path switches on the
 * object's type code and formats each kind of value. The GetTagBlobValueAs* family accepts only
 * blob objects whose byte count matches the target type, and decodes them with BitConverter.
 */
using System;
using System.Linq;
using System.Text;
using P1.ImageSdk;
using P1Infrastructure.Logging;

namespace InSight.Project;

static class MetaDbUtilities
{
    /// <summary>
    /// Extracts the String value of a tag from the metadata
    /// </summary>
    public static string GetTagValueAsString(MetaDataBase metaDb, string tagId, string errorString = null, uint maxBytesInBlob = 0)
    {
        // Starts as the fallback, so a missing or invalid tag returns errorString unchanged,
        // without the type suffix that the MetaObject overload adds.
        var stringValue = errorString;
        try
        {
            // Only tags the database reports as present are fetched; an absent tag leaves the
            // fallback in place.
            if (metaDb.Exist(tagId))
            {
                var mo = metaDb.GetObject(tagId);
                // errorString and maxBytesInBlob pass straight through. With the null default
                // here, the overload's error result is just the suffix, e.g. " (Type=3)", because
                // null concatenated with a string yields the string.
                if (mo.IsValid())
                    stringValue = GetTagValueAsString(mo, errorString, maxBytesInBlob);
            }
        }
        catch (Exception e)
        {
            // Some image types claim to support metaData, but don't
            Logger.LogWarning("Unable to access metadataDB. Exception: " + e.Message);
            return errorString;
        }
        return stringValue;
    }

    /// <summary>
    /// Decodes an 8-byte blob tag as a double in the machine's byte order. error stays true on
    /// every early return: tag missing or invalid, object not a blob, GetUBytes reporting an error,
    /// or any length other than 8. For example, a 4-byte blob returns defaultValue with error true.
    /// </summary>
    public static double GetTagBlobValueAsDouble(MetaDataBase metaDb, string tagId, out bool error, double defaultValue)
    {
        // Set first, so every exit except a successful conversion reports failure.
        error = true;
        var mo = GetObject(metaDb, tagId);
        if (mo == null)
        {
            error = true;
            return defaultValue;
        }

        // Tags typed as Double, Long and so on are not converted here; only raw blobs are decoded.
        if (mo.GetType() != MetaData.TypeBlob) return defaultValue;
        var mdBytes = mo.GetUBytes(ref error);
        // GetUBytes may set error through the ref argument. The exact length check keeps
        // BitConverter from reading past a short array or ignoring extra bytes.
        if (error || mdBytes.Length != 8) return defaultValue;
        try
        {
            var value = BitConverter.ToDouble(mdBytes, 0);
            error = false;
            return value;
        }
        catch (Exception e)
        {
            return defaultValue;
        }
    }

    /// <summary>
    /// Same flow as GetTagBlobValueAsDouble, but it needs exactly 4 bytes and decodes a float.
    /// </summary>
    public static float GetTagBlobValueAsFloat(MetaDataBase metaDb, string tagId, out bool error, float defaultValue)
    {
        error = true;
        var mo = GetObject(metaDb, tagId);
        if (mo == null)
        {
            error = true;
            return defaultValue;
        }

        if (mo.GetType() != MetaData.TypeBlob) return defaultValue;
        var mdBytes = mo.GetUBytes(ref error);
        if (error || mdBytes.Length != 4) return defaultValue;
        try
        {
            var value = BitConverter.ToSingle(mdBytes, 0);
            error = false;
            return value;
        }
        catch (Exception e)
        {
            return defaultValue;
        }
    }

    /// <summary>
    /// Same flow; exactly 8 bytes are read as an unsigned 64-bit integer.
    /// </summary>
    public static ulong GetTagBlobValueAsULong(MetaDataBase metaDb, string tagId, out bool error, ulong defaultValue)
    {
        error = true;
        var mo = GetObject(metaDb, tagId);
        if (mo == null)
        {
            error = true;
            return defaultValue;
        }

        if (mo.GetType() != MetaData.TypeBlob) return defaultValue;
        var mdBytes = mo.GetUBytes(ref error);
        if (error || mdBytes.Length != 8) return defaultValue;
        try
        {
            var value = BitConverter.ToUInt64(mdBytes, 0);
            error = false;
            return value;
        }
        catch (Exception e)
        {
            return defaultValue;
        }
    }

    /// <summary>
    /// Same flow; exactly 8 bytes are read as a signed 64-bit integer.
    /// </summary>
    public static long GetTagBlobValueAsLong(MetaDataBase metaDb, string tagId, out bool error, long defaultValue)
    {
        error = true;
        var mo = GetObject(metaDb, tagId);
        if (mo == null)
        {
            error = true;
            return defaultValue;
        }

        if (mo.GetType() != MetaData.TypeBlob) return defaultValue;
        var mdBytes = mo.GetUBytes(ref error);
        if (error || mdBytes.Length != 8) return defaultValue;
        try
        {
            var value = BitConverter.ToInt64(mdBytes, 0);
            error = false;
            return value;
        }
        catch (Exception e)
        {
            return defaultValue;
        }
    }

    /// <summary>
    /// Same flow; exactly 4 bytes are read as an unsigned 32-bit integer.
    /// </summary>
    public static uint GetTagBlobValueAsUInt(MetaDataBase metaDb, string tagId, out bool error, uint defaultValue)
    {
        error = true;
        var mo = GetObject(metaDb, tagId);
        if (mo == null)
        {
            error = true;
            return defaultValue;
        }

        if (mo.GetType() != MetaData.TypeBlob) return defaultValue;
        var mdBytes = mo.GetUBytes(ref error);
        if (error || mdBytes.Length != 4) return defaultValue;
        try
        {
            var value = BitConverter.ToUInt32(mdBytes, 0);
            error = false;
            return value;
        }
        catch (Exception e)
        {
            return defaultValue;
        }
    }

    /// <summary>
    /// Same flow; exactly 4 bytes are read as a signed 32-bit integer.
    /// </summary>
    public static int GetTagBlobValueAsInt(MetaDataBase metaDb, string tagId, out bool error, int defaultValue)
    {
        error = true;
        var mo = GetObject(metaDb, tagId);
        if (mo == null)
        {
            error = true;
            return defaultValue;
        }

        if (mo.GetType() != MetaData.TypeBlob) return defaultValue;
        var mdBytes = mo.GetUBytes(ref error);
        if (error || mdBytes.Length != 4) return defaultValue;
        try
        {
            var value = BitConverter.ToInt32(mdBytes, 0);
            error = false;
            return value;
        }
        catch (Exception e)
        {
            return defaultValue;
        }
    }

    /// <summary>
    /// Shared lookup for the blob readers. It returns the object only when it exists and IsValid is
    /// true, and returns null for absence, invalidity or a logged exception, so callers treat all
    /// three cases alike.
    /// </summary>
    private static MetaObject GetObject(MetaDataBase metaDb, string tagId)
    {
        try
        {
            if (metaDb.Exist(tagId))
            {
                var mo = metaDb.GetObject(tagId);
                if (mo.IsValid())
                    return mo;
            }
        }
        catch (Exception e)
        {
            // Some image types claim to support metaData, but don't
            Logger.LogWarning("Unable to access metadataDB. Exception: " + e.Message);
            return null;
        }
        return null;

    }

    /// <summary>
    /// Extracts the appropriately typed value of a tag from the metadata
    /// <param name="tag">the metadata tag</param>
    /// <param name="errorString">String returned for an error</param>
    /// <param name="maxBytesInBlob">Max number of bytes in a blob we'll return</param>
    /// </summary>
    public static string GetTagValueAsString(MetaObject tag, string errorString = "error",
        uint maxBytesInBlob = 0)
    {
        var error = false;
        // The type code is appended once, up front, so every error result below carries it, e.g.
        // "error (Type=2)". Successful results never include it.
        errorString += " (Type=" + tag.GetType() + ")";
        switch (tag.GetType())
        {
            case MetaData.TypeByte:
                var byteValue = tag.GetUByte(ref error);
                return error ? errorString : $"{byteValue}";
            case MetaData.TypeASCII:
                // Zap0 removes every NUL character; a null string is then mapped to an empty
                // string.
                var retString = Zap0(tag.GetString(ref error));
                return error ? errorString : retString ?? "";
            case MetaData.TypeShort:
                var shortValue = tag.GetUWord(ref error);
                return error ? errorString : $"{shortValue}";
            case MetaData.TypeLong:
                var longValue = tag.GetULong(ref error);
                return error ? errorString : $"{longValue}";
            case MetaData.TypeRational:
                var rational = tag.GetURational(ref error);
                // The quotient is computed in double arithmetic, before error is checked, so a
                // zero denominator gives infinity or NaN rather than an exception. For example,
                // 1/3 is shown as "1/3 (0.333)".
                var real = (double)rational.nom / rational.denom;
                var ratString = $"{rational.nom}/{rational.denom} ({real:F3})";
                return error ? errorString : ratString ?? "";
            case MetaData.TypeSByte:
                var sbyteValue = tag.GetSByte(ref error);
                return error ? errorString : $"{sbyteValue}";
            case MetaData.TypeBlob:
                var count = tag.GetCount();
                // Blobs longer than maxBytesInBlob are summarised by size only. With the default
                // of 0, every non-empty blob ends up here, e.g. "Blob (12 bytes)".
                if (count > maxBytesInBlob) return $"Blob ({count} bytes)";
                var numBytes = Math.Min(maxBytesInBlob, count);
                var blob = tag.GetUBytes(ref error);
                if (error) return errorString;
                // A blob that fits is listed as its count followed by hex bytes, e.g. three bytes
                // give "3: 0x01 0xA0 0xFF".
                string res = $"{count}:";
                for (var i = 0; i < numBytes; i++)
                    res += " 0x" + ($"{blob[i]:X2}");
                if (count > numBytes) res += "..";
                return res;
            case MetaData.TypeSShort:
                var sshortValue = tag.GetSWord(ref error);
                return error ? errorString : $"{sshortValue}";
            case MetaData.TypeSLong:
                var slongValue = tag.GetSLong(ref error);
                return error ? errorString : $"{slongValue}";
            case MetaData.TypeSRational:
                var srational = tag.GetSRational(ref error);
                var sreal = (double)srational.nom / srational.denom;
                var sratString = $"{srational.nom}/{srational.denom} ({sreal:F3})";
                return error ? errorString : sratString ?? "";
            case MetaData.TypeFloat:
                var floatValue = tag.GetFloat(ref error);
                return error ? errorString : $"{floatValue}";
            case MetaData.TypeDouble:
                var doubleValue = tag.GetDouble(ref error);
                return error ? errorString : $"{doubleValue}";
            // IFD tags are only labelled; their contents are not read.
            case MetaData.TypeIFD:
                return "IFD - Image File Directory";
            // Unmatched codes are reported with their number rather than with errorString.
            default:
                return $"Unknown type: {tag.GetType()}";
        }
    }

    /// <summary>
    /// Labels a tag's type code for display. The code is zero-padded to two digits, so a code of 3
    /// appears as "(03)" before the name, and codes not listed fall through to "Unknown".
    /// </summary>
    public static string GetTagTypeAsString(MetaObject tag)
    {
        var type = tag.GetType();
        switch (type)
        {
            case MetaData.TypeByte:
                return $"({type:D2}) Byte";
            case MetaData.TypeASCII:
                return $"({type:D2}) ASCII";
            case MetaData.TypeShort:
                return $"({type:D2}) Short";
            case MetaData.TypeLong:
                return $"({type:D2}) Long";
            case MetaData.TypeRational:
                return $"({type:D2}) Rational";
            case MetaData.TypeSByte:
                return $"({type:D2}) SByte";
            case MetaData.TypeBlob:
                return $"({type:D2}) BLOB";
            case MetaData.TypeSShort:
                return $"({type:D2}) SShort";
            case MetaData.TypeSLong:
                return $"({type:D2}) SLong";
            case MetaData.TypeSRational:
                return $"({type:D2}) SRational";
            case MetaData.TypeFloat:
                return $"({type:D2}) Float";
            case MetaData.TypeDouble:
                return $"({type:D2}) Double";
            case MetaData.TypeIFD:
                return $"({type:D2}) IFD";
        }
        return $"({type:D2}) Unknown";
    }


    /// <summary>
    /// Removes every NUL character; null input yields null.
    /// </summary>
    public static string Zap0(string str) => str?.Replace("\0", "");
}
