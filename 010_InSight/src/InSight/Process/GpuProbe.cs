/*
 * Reports the free memory, in megabytes, of the NVIDIA GPU with the most free memory.
 * GetAvailableMemory first tries to load nvml.dll from a short candidate list, then queries every
 * device through NVML P/Invoke calls and logs one CSV-style row per GPU. If the library cannot be
 * found, it runs nvidia-smi and parses its CSV output instead. Both paths return the largest
 * per-device free figure and log the sum only as a diagnostic. Every outcome is mapped to a
 * ReturnCode rather than thrown, and availableMemoryMB stays 0 unless some device reports memory.
 */
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using P1Infrastructure.Logging;

namespace InSight.Process;

internal static class GpuProbe
{
    /// <summary>
    /// Outcome codes of the probe. Only Success means availableMemoryMB was computed, and even then
    /// it can be 0 when no device reported memory.
    /// </summary>
    internal enum ReturnCode : int
    {
        Success = 0,
        UnexpectedError = 1,
        NvmlCallFailed = 2,
        NvmlOrGpuNotFound = 3,
        // Interop/runtime issues
        NvmlEntryPointMissing = 5,
        NvmlBitnessMismatch = 6,

        // Fallback path issues
        NvidiaSmiFailed = 7,
    }

    /// <summary>
    /// Each NVML call signals success by returning 0. Any other value is treated as a failure,
    /// without telling the causes apart.
    /// </summary>
    private const int KNvmlSuccess = 0;

    // nvmlReturn_t nvmlInit_v2(void);
    [DllImport("nvml.dll", EntryPoint = "nvmlInit_v2", CallingConvention = CallingConvention.Cdecl)]
    private static extern int nvmlInit_v2();

    // nvmlReturn_t nvmlShutdown(void);
    [DllImport("nvml.dll", EntryPoint = "nvmlShutdown", CallingConvention = CallingConvention.Cdecl)]
    private static extern int nvmlShutdown();

    // nvmlReturn_t nvmlDeviceGetCount_v2(unsigned int* deviceCount);
    [DllImport("nvml.dll", EntryPoint = "nvmlDeviceGetCount_v2", CallingConvention = CallingConvention.Cdecl)]
    private static extern int nvmlDeviceGetCount_v2(out int deviceCount);

    // nvmlReturn_t nvmlDeviceGetHandleByIndex_v2(unsigned int index, nvmlDevice_t* device);
    [DllImport("nvml.dll", EntryPoint = "nvmlDeviceGetHandleByIndex_v2", CallingConvention = CallingConvention.Cdecl)]
    private static extern int nvmlDeviceGetHandleByIndex_v2(int index, out IntPtr device);

    // nvmlReturn_t nvmlDeviceGetName(nvmlDevice_t device, char* name, unsigned int length);
    [DllImport("nvml.dll", EntryPoint = "nvmlDeviceGetName", CallingConvention = CallingConvention.Cdecl)]
    private static extern int nvmlDeviceGetName(IntPtr device, IntPtr name, int length);

    // Memory struct from NVML: all values are ulongs (bytes)
    [StructLayout(LayoutKind.Sequential)]
    private struct NvmlMemoryUsage
    {
        /// <summary>
        /// Field order must stay total, free, used. The layout is sequential, so NVML fills these
        /// by position, and reordering them would swap the values.
        /// </summary>
        public ulong total; // bytes
        public ulong free;  // bytes
        public ulong used;  // bytes                             
    }

    // Memory info getter
    [DllImport("nvml.dll", EntryPoint = "nvmlDeviceGetMemoryInfo", CallingConvention = CallingConvention.Cdecl)]
    private static extern int nvmlDeviceGetMemoryInfo(IntPtr device, out NvmlMemoryUsage memory);

    /// <summary>
    /// The result is the free memory of the single GPU with the most free memory, not the sum. With
    /// two GPUs reporting 8192 and 3072 MB free, totalFree is 11264 but availableMemoryMB is 8192.
    /// Devices whose handle or memory query fails are skipped, so Success can come back with 0.
    /// </summary>
    public static ReturnCode GetAvailableMemory(out long availableMemoryMB)
    {
        Logger.LogInformation("NVIDIA NVML Memory Probe");
        // Set before anything else so that every failing return leaves a defined 0.
        availableMemoryMB = 0;

        try
        {
            // (Optional) preload from a known location and note where we found it
            if (!TryPreloadNvml(out string? foundPath))
            {
                // When no candidate loads, foundPath holds all searched candidates joined by "; ",
                // and control goes straight to nvidia-smi without touching NVML.
                Logger.LogInformation($"nvml.dll not found. Searched: {foundPath}");
                Logger.LogInformation("Attempting nvidia-smi fallback...");
                return TryNvidiaSmiFallback(out availableMemoryMB);                
            }

            // Init runs before the inner try, so a failed init returns without calling
            // nvmlShutdown. Shutdown is paired only with a successful init.
            int rc = nvmlInit_v2();
            if (rc != KNvmlSuccess)
            {
                Logger.LogInformation($"NVML init failed. Is the NVIDIA driver installed and running?");
                return ReturnCode.NvmlCallFailed;
            }

            // Returns and exceptions inside this block still run the finally, so NVML is shut down
            // on every exit after a successful init.
            try
            {
                rc = nvmlDeviceGetCount_v2(out int count);
                if (rc != KNvmlSuccess)
                {
                    Logger.LogInformation($"nvmlDeviceGetCount failed.");
                    return ReturnCode.NvmlCallFailed;
                }

                if (count <= 0)
                {
                    Logger.LogInformation($"No NVIDIA GPUs detected by NVML.");
                    return ReturnCode.NvmlOrGpuNotFound;
                }
                // Both accumulators are in whole megabytes, because each device's byte count is
                // divided by MB before it is compared or added.
                ulong maxFree = 0;
                ulong totalFree = 0;

                Logger.LogInformation($"Index,Name,TotalMB,UsedMB,FreeMB");

                for (int i = 0; i < count; i++)
                {
                    IntPtr device;
                    // A device whose handle can't be fetched is logged and skipped, and it
                    // contributes nothing to the result.
                    rc = nvmlDeviceGetHandleByIndex_v2(i, out device);
                    if (rc != KNvmlSuccess)
                    {
                        Logger.LogInformation($"{i},<handle error>");
                        continue;
                    }
                                        
                    // NVML writes the name into this 96-byte unmanaged buffer, whose size is
                    // passed as the length limit. The finally frees it even if a later call
                    // throws.
                    IntPtr namePtr = Marshal.AllocHGlobal(96);
                    try
                    {
                        // This label is used when the name query fails or yields blank text. The
                        // name only ever appears in the log.
                        string name = "NVIDIA GPU";
                        rc = nvmlDeviceGetName(device, namePtr, 96);
                        if (rc == KNvmlSuccess)
                        {
                            // Reads an ANSI string up to the first null byte in the buffer.
                            string? n = Marshal.PtrToStringAnsi(namePtr);
                            if (!string.IsNullOrWhiteSpace(n)) name = n;
                        }

                        NvmlMemoryUsage mem;
                        rc = nvmlDeviceGetMemoryInfo(device, out mem);
                        if (rc == KNvmlSuccess)
                        {
                            // Integer division truncates: 8589934592 bytes free becomes 8192 MB,
                            // and anything under 1 MB becomes 0.
                            const ulong MB = 1024 * 1024;
                            Logger.LogInformation($"{i},{name},{mem.total / MB},{mem.used / MB},{mem.free / MB}");
                            maxFree = Math.Max(maxFree, mem.free / MB);
                            totalFree += mem.free / MB;
                        }
                        else
                        {
                            Logger.LogInformation($"{i},{name},<mem query failed>");
                        }
                    }
                    finally
                    {
                        Marshal.FreeHGlobal(namePtr);
                    }
                }
                Logger.LogDebug($"Available GPU RAM (Nvidia): {maxFree} - total {totalFree}");
                // Only the per-device maximum is returned. The total is logged at debug level and
                // nowhere else.
                availableMemoryMB = (long)maxFree;
            }
            finally
            {
                nvmlShutdown(); // always shut down
            }
            return ReturnCode.Success;            
        }
        catch (DllNotFoundException)
        {
            // Raised by the first P/Invoke call when nvml.dll can't be resolved, and handled the
            // same way as a failed preload.
            Logger.LogInformation("nvml.dll not found at runtime. Attempting nvidia-smi fallback...");
            return TryNvidiaSmiFallback(out availableMemoryMB);            
        }
        catch (EntryPointNotFoundException)
        {
            // The loaded library lacks one of the imported exports. No nvidia-smi fallback is
            // tried on this path.
            Logger.LogInformation("nvml.dll found but required entry point missing (version mismatch).");
            return ReturnCode.NvmlEntryPointMissing;            
        }
        catch (BadImageFormatException)
        {
            // Bitness mismatch: 32-bit process vs 64-bit nvml.dll, or vice versa
            Logger.LogInformation("nvml.dll architecture mismatch. Use a 64-bit build and ensure 64-bit driver.");
            return ReturnCode.NvmlBitnessMismatch;            
        }
        catch (Exception ex)
        {
            // Any other exception ends the probe with UnexpectedError and no nvidia-smi attempt.
            Logger.LogInformation("ERROR: " + ex.ToString());
            return ReturnCode.UnexpectedError;            
        }
    }

    /// <summary>
    /// Tries each candidate in order and stops at the first one that loads, discarding the returned
    /// handle. On success, where holds the path that loaded. On failure, it holds the whole list
    /// joined by "; " for the caller to log.
    /// </summary>
    private static bool TryPreloadNvml(out string where)
    {
        string[] candidates =
        [
            "nvml.dll",
            $"{Environment.ExpandEnvironmentVariables(@"C:\Windows\System32\nvml4.dll")}",
            Path.Combine(AppContext.BaseDirectory, "nvml.dll")
        ];
        foreach (var path in candidates)
        {
            if (NativeLibrary.TryLoad(path, out _))
            {
                where = path;
                return true;
            }
        }
        where = string.Join("; ", candidates);
        return false;
    }

    /// <summary>
    /// Runs nvidia-smi once with CSV output, no header and no units, so each line should read
    /// index, name, uuid, total, used, free in MiB. Lines that don't parse are logged and skipped.
    /// The result is the largest free value among the kept lines, or 0 if none are kept.
    /// </summary>
    private static ReturnCode TryNvidiaSmiFallback(out long availableMemoryMB)
    {
        availableMemoryMB = 0;
        try
        {
            var psi = new ProcessStartInfo
            {
                FileName = "nvidia-smi",
                Arguments = "--query-gpu=index,name,uuid,memory.total,memory.used,memory.free --format=csv,noheader,nounits",
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                UseShellExecute = false,
                CreateNoWindow = true
            };

            // Process.Start throws rather than returning null when nvidia-smi can't be found. That
            // exception lands in the catch below and still yields NvidiaSmiFailed.
            using var proc = System.Diagnostics.Process.Start(psi);
            if (proc == null)
            {
                Logger.LogInformation("Failed to start nvidia-smi.");
                return ReturnCode.NvidiaSmiFailed;
            }

            // Output is read in full before the exit code is checked. Stderr is logged only when
            // the exit code is nonzero.
            string stdout = proc.StandardOutput.ReadToEnd();
            string stderr = proc.StandardError.ReadToEnd();
            proc.WaitForExit();

            if (proc.ExitCode != 0)
            {
                Logger.LogInformation($"nvidia-smi failed:");                
                Logger.LogInformation(stderr);
                return ReturnCode.NvidiaSmiFailed;
            }
            var maxFree = 0L;
            var totalFree = 0L;
            // Parse CSV lines: index, name, uuid, total, used, free (MiB)
            Logger.LogInformation($"Index,Name,UUID,TotalMB,UsedMB,FreeMB");

            // Splitting on both CR and LF with empty entries removed handles CRLF line endings
            // without producing blank lines.
            foreach (var line in stdout.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var trimmedLine = line.Trim();
                Logger.LogInformation(trimmedLine);
                // A header row starting with "Index" is skipped in case one appears, even though
                // noheader is requested.
                if (trimmedLine.StartsWith("Index", StringComparison.OrdinalIgnoreCase))
                    continue;

                // Split by commas safely
                var parts = trimmedLine.Split(',');

                // Expect at least 6 columns
                if (parts.Length < 6)
                {
                    // A line with more than six fields still passes this check, because fields are
                    // taken by position from the start.
                    Logger.LogWarning("Skipping line (expected 6 columns): {Line}", trimmedLine);
                    continue;
                }

                // Trim each field
                for (int i = 0; i < parts.Length; i++)
                    parts[i] = parts[i].Trim();

                // Index (should be a non-negative integer)
                if (!int.TryParse(parts[0], NumberStyles.Integer, CultureInfo.InvariantCulture, out var index))
                {
                    Logger.LogWarning("Skipping line (invalid Index): {Line}", trimmedLine);
                    continue;
                }

                string name = parts[1];
                string uuid = parts[2];

                // Memory columns are integers in MiB (possibly '+0' with '+' sign is still an int)
                if (!TryParseLong(parts[3], out long totalMB))
                {
                    Logger.LogWarning("Skipping line (invalid TotalMB): {Line}", trimmedLine);
                    continue;
                }
                // Total and used are parsed only to validate the line. A line counts toward the
                // result only if all three memory fields parse.
                if (!TryParseLong(parts[4], out long usedMB))
                {
                    Logger.LogWarning("Skipping line (invalid UsedMB): {Line}", trimmedLine);
                    continue;
                }
                if (!TryParseLong(parts[5], out long freeMB))
                {
                    Logger.LogWarning("Skipping line (invalid FreeMB): {Line}", trimmedLine);
                    continue;
                }

                Logger.LogInformation($"GPU {index} ({name}) FreeMB={freeMB}");
                // Same rule as the NVML path: the largest single-GPU free value wins, and the sum
                // is only logged.
                maxFree = Math.Max(maxFree, freeMB);
                totalFree += freeMB;
            }

            Logger.LogDebug($"Available GPU RAM (Nvidia): {maxFree} - total {totalFree}");
            availableMemoryMB = maxFree;
            return ReturnCode.Success;            
        }
        catch (Exception ex)
        {
            Logger.LogInformation("nvidia-smi fallback failed: " + ex.Message);
            return ReturnCode.NvidiaSmiFailed;
        }
    }

    /// <summary>
    /// Parses an optional sign plus the leading run of digits and ignores any trailing text, so
    /// "24576 MiB" yields 24576 and "+0" yields 0. With no digits after the sign, the whole trimmed
    /// text is parsed instead, so "[N/A]" or "-" return false with value 0.
    /// </summary>
    private static bool TryParseLong(string text, out long value)
    {
        text = text.Trim();

        // Remove a leading '+' or '-' sign for the scan, but keep it for final parsing
        int i = 0;
        if (text.StartsWith("+") || text.StartsWith("-"))
            i = 1;

        // Collect leading digits only (stop at first non-digit)
        int start = i;
        while (i < text.Length && char.IsDigit(text[i])) i++;

        // The substring starts at 0 so that a leading sign is kept in the parsed number.
        string number = text.Substring(0, i == start ? text.Length : i); // if no digits, fall back to whole

        // Parse the (possibly signed) integer; fails if there are no digits
        return long.TryParse(number, NumberStyles.Integer, CultureInfo.InvariantCulture, out value);
    }                
}
