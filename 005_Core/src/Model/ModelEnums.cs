/*
 * Declares plain enumerations for model values; only CallDirection, LicenseType and RecordingMode
 * set explicit numbers, and the rest count up from 0.
 */
namespace Core.Model {
	public enum CallDirection {
		/// <summary>
		/// At -1, default(CallDirection) is Incoming, not None.
		/// </summary>
		None = -1,
		Incoming,
		Outgoing
	}

	public enum CautionAlert {
		None,
		Warning,
		Banned,
		PrizeWinner,
		RepeatCaller
	}

	public enum GenderType {
		Unknown,
		Male,
		Female
	}

	public enum LicenseType {
		/// <summary>
		/// At -1, an unassigned LicenseType holds Lite, not None.
		/// </summary>
		None = -1,
		Lite,
		Trial,
		Full
	}

	public enum LineModelState {
		Idle,
		RingingIn,
		RingingOut,
		Active,
		Screened,
		Held,
		HeldAlternative,
		OnAir,
		Failed,
		Busy,
		InUseElseWhere
	}

	public enum HybridModelState {
		Idle,
		OnAir,
		OnAirMultipleLines
	}

	public enum LoginState {
		FailedToConnect,
		BadLogin,
		InvalidResponse,
		Success
	}

	public enum RecordingMode {
		None = 0,
		Manual = 1,
		Automatic = 2
	}

	public enum ReleaseState {
		Inactive,
		Promote,
		Current,
		Old,
		NotSupported
	}
}
