/*
 * Logging contract with Info, Warn, Debug and Error levels. Format overloads take params values,
 * and Debug and Error accept an optional exception.
 */
namespace EVVETIA.SYMELOR.Logging
{
	using System;

	/// <summary>
	/// logger interface.
	/// </summary>
	public interface ILogger
	{
		void Info(string message);
		void Info(string message, params object[] values);
		void Warn(string message);
		void Warn(string message, params object[] values);
		void Debug(string message,Exception e=null);
		void Debug(string message, params object[] values);
		void Error(string message, Exception e = null);
	}
}
