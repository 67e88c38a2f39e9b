namespace OUTPUT___FrequencyVisualizer.Controls
{
	/// <summary>
	/// Wave shapes that Periode draws.
	/// </summary>
	public enum FrequencyTypes
	{
		Sinus,
		PositiveWave,
		NegativeWave,
		Rectangle,
		PositiveRectangle,
		NegativeRectangle
	}
}
