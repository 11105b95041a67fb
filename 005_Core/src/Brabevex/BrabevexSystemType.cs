namespace Core.Brabevex
{
	public enum BrabevexSystemType
	{
		/// <summary>
		/// None is 0, the value an unassigned BrabevexSystemType holds.
		/// </summary>
		None,
		Vx,
		HX6,
		IQ6
	}
}
