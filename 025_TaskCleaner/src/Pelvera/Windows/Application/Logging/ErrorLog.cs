using System;

namespace Pelvera.Windows.Application.Logging
{
	/// <summary>
	/// A writer holding a program's error log file open.
	/// </summary>
	public interface IErrorLogWriter : IDisposable
	{
	}

	public static class ErrorLog
	{
		/// <summary>
		/// Closes the writer so that its log file can be deleted. A writer never opened (null) is
		/// left as it is.
		/// </summary>
		public static void CloseErrorLogWriter(IErrorLogWriter writer)
		{
			if (writer != null)
			{
				writer.Dispose();
			}
		}
	}
}
