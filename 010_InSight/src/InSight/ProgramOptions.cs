/*
 * Maps an edition value to a product name, an edition label and a set of feature switches. The
 * constructor sets the switches once for the chosen edition, and any switch a case does not name
 * keeps the bool default of false. SetTestMode can then mark test mode and add a fixed group of
 * features on top of the edition's set, but it never turns a switch off. All switch setters are
 * public, so callers can still change them after construction.
 */
using System.Diagnostics.CodeAnalysis;

namespace InSight

{
    public class ProgramOptions

    {
        /// <summary>
        /// The constructor has a case for each of these seven members, so its default branch is
        /// reached only by an undefined value cast from an integer.
        /// </summary>
        public enum ProgramEdition

        {
            IxdeVik,
            Core,
            Basic,
            Advanced,
            Aerial,
            IXViewBasic,
            IXViewAdvanced
        }

        /// <summary>
        /// Edition is assigned before the switch and is get-only, so it records the requested
        /// edition even when the default branch runs.
        /// </summary>
        public ProgramOptions(ProgramEdition programEdition)

        {
            Edition = programEdition;

            switch (programEdition)
            {
                // This edition is the only one that enables MetaDataDumpAll and CameraTrace.
                case ProgramEdition.IxdeVik:
                    ProgramName = "InSight";
                    EditionName = "IxdeVik Internal Edition";
                    EnableAddImages = true;
                    EnableProcessing = true;
                    EnableCameraSupport = true;
                    EnableAdjustments = true;
                    EnableAllAdjustments = true;
                    EnableCardSupport = true;
                    EnableExternalCalibrations = true;
                    EnableSelectRecipes = true;
                    EnablePlacingOutputfilesNextToSourceFiles = true;
                    EnableCopying = true;
                    EnableWhiteBalance = true;
                    EnableMetaDataDump = true;
                    EnableMetaDataDumpAll = true;
                    EnableCameraTrace = true;
                    EnableRating = true;
                    EnableIccAndFilmCurves = true;
                    break;

                case ProgramEdition.Core:
                    ProgramName = "InSight";
                    EditionName = "Core Edition";
                    EnableSelectRecipes = true;
                    EnableAddImages = true;
                    EnableProcessing = true;
                    // Setting false here has the same effect as leaving the switch unset.
                    EnableCardSupport = false;
                    EnableAdjustments = true;
                    EnableWhiteBalance = true;
                    EnableRating = true;
                    break;

                case ProgramEdition.Basic:
                    ProgramName = "InSight";
                    EditionName = "Basic Edition";
                    EnableAddImages = true;
                    EnableProcessing = true;
                    EnableAdjustments = true;
                    EnableCardSupport = true;
                    EnableCopying = true;
                    EnableWhiteBalance = true;
                    EnableRating = true;
                    break;

                // Compared with Basic, this edition leaves card support, copying and white balance
                // off.
                case ProgramEdition.Advanced:
                    ProgramName = "InSight";
                    EditionName = "Advanced Edition";
                    EnableAddImages = true;
                    EnableAdjustments = true;
                    EnableProcessing = true;
                    EnableRating = true;
                    break;

                // The two iX View editions enable the same eleven switches and differ only in
                // EditionName.
                case ProgramEdition.IXViewBasic:
                    ProgramName = "iX View";
                    EditionName = "Basic Edition";
                    EnableAddImages = true;
                    EnableProcessing = true;
                    EnableSelectRecipes = true;
                    EnableAdjustments = true;
                    EnableRating = true;
                    EnablePlacingOutputfilesNextToSourceFiles = true;
                    EnableAllAdjustments = true;
                    EnableIccAndFilmCurves = true;
                    EnableMetaDataDump = true;
                    EnableExternalCalibrations = true;
                    EnableWhiteBalance = true;
                    break;

                case ProgramEdition.IXViewAdvanced:
                    ProgramName = "iX View";
                    EditionName = "Advanced Edition";
                    EnableAddImages = true;
                    EnableSelectRecipes = true;
                    EnableAdjustments = true;
                    EnableProcessing = true;
                    EnableRating = true;
                    EnableAllAdjustments = true;
                    EnableIccAndFilmCurves = true;
                    EnableMetaDataDump = true;
                    EnableExternalCalibrations = true;
                    EnableWhiteBalance = true;
                    EnablePlacingOutputfilesNextToSourceFiles = true;
                    break;

                // This is the only edition that enables Aerial and TouchUI. Its EditionName is
                // empty, so only ProgramName identifies it.
                case ProgramEdition.Aerial:
                    ProgramName = "iXTrigger";
                    EditionName = "";
                    EnableCameraSupport = true;
                    EnableAerial = true;
                    EnableTouchUI = true;
                    EnableAddImages = true;
                    EnableProcessing = false;
                    EnableRating = false;
                    break;

                // Here only the names are set and every switch stays false.
                default:
                    ProgramName = "InSight";
                    EditionName = "";
                    break;
            }
        }

        /// <summary>
        /// Always sets IsTestMode. When enableFeatures is true it also turns on seven switches and
        /// leaves the others as the edition set them. Calling it with false does not undo an
        /// earlier call with true.
        /// </summary>
        [SuppressMessage("ReSharper", "SuggestBaseTypeForParameter")]
        public void SetTestMode(bool enableFeatures = false)
        {
            IsTestMode = true;
            if (enableFeatures)
            {
                EnableCameraSupport = true;
                EnableAdjustments = true;
                EnableAllAdjustments = true;
                EnableCardSupport = true;
                EnableIccAndFilmCurves = true;
                EnableExternalCalibrations = true;
                EnableSelectRecipes = true;
            }
        }

        /// <summary>
        /// Get-only, so the edition is fixed once construction finishes, even though the switches
        /// can still change.
        /// </summary>
        public ProgramEdition Edition { get; }

        public string ProgramName { get; private set; }

        public string EditionName { get; private set; }

        /// <summary>
        /// The public setter can flip test mode without enabling the extra features that
        /// SetTestMode(true) adds.
        /// </summary>
        public bool IsTestMode { get; set; }

        public bool EnableCameraSupport { get; set; }

        public bool EnableAdjustments { get; set; }

        public bool EnableAllAdjustments { get; set; }

        public bool EnableMetaDataDump { get; set; }

        public bool EnableMetaDataDumpAll { get; set; }

        public bool EnableCameraTrace { get; set; }

        public bool EnableCardSupport { get; set; }

        public bool EnableIccAndFilmCurves { get; set; }

        public bool EnableExternalCalibrations { get; set; }

        public bool EnableSelectRecipes { get; set; }

        public bool EnablePlacingOutputfilesNextToSourceFiles { get; set; }

        public bool EnableCopying { get; set; }

        public bool EnableWhiteBalance { get; set; }

        public bool EnableAerial { get; set; }

        public bool EnableDashboard { get; set; }

        public bool EnableProcessing { get; set; }

        public bool EnableAddImages { get; set; }

        public bool EnableTouchUI { get; set; }

        public bool EnableRating { get; set; }
    }
}
