namespace Quameza
{
	public class LogLevel
	{
		/// <summary>
		/// Above every Log level, so every LogLevel setting lets it through.
		/// </summary>
		public const int MESSAGE_ALL = int.MaxValue;
	}
}
