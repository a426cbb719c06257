namespace InSight
{
	/// <summary>
	/// Per-program identity plus the config, log, recipe, calibration and other folders the
	/// programs use.
	/// </summary>
	public interface IApplicationContext
	{
		/// <summary>The running program; the App sets itself here when it starts.</summary>
		static IApplicationContext Current { get; set; }

		ProgramType ProgramId { get; }
		ProgramOptions.ProgramEdition DefaultEdition { get; }

		string ProgramName { get; }
		string ProgramShortName { get; }

		bool FirstTimeRun { get; }

		// General, shared by programs
		string ConfigFolder { get; }
		string ConfigBackupFolder { get; }
		string DebugLogFolder { get; }
		string RecipeFolder { get; }

		// Mainly for iXView - InSight has project support
		string? CurrentProject { get; }

		/// <summary>
		/// Folder that holds the geometric calibration data.
		/// </summary>
		string GeometricCalibrationsFolder { get; }

		string TempFolder { get; }

		string ColorProfileFolder { get; }

		string FilmCurveFolder { get; }

		string RegistrationFolder { get; }

		string CameraLogFolder { get; }

		void RestoreWindowsPositions();
	}
}
