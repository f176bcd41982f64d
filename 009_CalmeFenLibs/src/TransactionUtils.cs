using System;
using System.Transactions;

namespace CalmeFen.Libs
{
	/// <summary>
	/// Utilities for creating TransactionScope with proper timeout configuration.
	/// </summary>
	public class TransactionUtils
	{
		private const int DEFAULT_TIMEOUT_MINUTES = 30;

		/// <summary>
		/// Creates a TransactionScope with the specified timeout.
		/// ALWAYS logs the timeout value. If requested timeout exceeds system MaximumTimeout, logs a warning.
		/// </summary>
		/// <param name="timeoutMinutes">Timeout in minutes (default: DEFAULT_TIMEOUT_MINUTES)</param>
		/// <returns>TransactionScope configured with the specified timeout</returns>
		public static TransactionScope CreateTransactionScope(int timeoutMinutes = DEFAULT_TIMEOUT_MINUTES)
		{
			// Get system maximum timeout
			TimeSpan systemMaxTimeout = TransactionManager.MaximumTimeout;
			
			// Calculate requested timeout
			TimeSpan requestedTimeout = TimeSpan.FromMinutes(timeoutMinutes);
			
			// Use minimum between requested and system max (to avoid exceptions)
			TimeSpan actualTimeout = requestedTimeout > systemMaxTimeout ? systemMaxTimeout : requestedTimeout;
			
			// Log if requested exceeds system maximum
			if (requestedTimeout > systemMaxTimeout)
			{
				Log.wl($"[TransactionUtils] WARNING: Requested timeout ({timeoutMinutes} min) exceeds system MaximumTimeout ({systemMaxTimeout.TotalMinutes} min). Using system maximum.", 1);
			}
			else
			{
				// Always log the timeout being used
				Log.wl($"[TransactionUtils] Creating transaction with timeout: {timeoutMinutes} min (MaximumTimeout: {systemMaxTimeout.TotalMinutes} min)");
			}
			
			// ReadCommitted replaces TransactionScope's default of Serializable. When an ambient
			// transaction is joined, a different isolation level makes the constructor throw.
			TransactionOptions txOptions = new TransactionOptions
			{
				IsolationLevel = System.Transactions.IsolationLevel.ReadCommitted,
				Timeout = actualTimeout
			};
			
			// Required joins an existing ambient transaction instead of starting one. Async flow
			// keeps the transaction across awaits. A zero timeout means no timeout, and a negative
			// one throws.
			return new TransactionScope(
				TransactionScopeOption.Required,
				txOptions,
				TransactionScopeAsyncFlowOption.Enabled
			);
		}
		
		/// <summary>
		/// Gets the system maximum timeout for transactions.
		/// </summary>
		/// <returns>Maximum timeout allowed by the system</returns>
		public static TimeSpan GetMaximumTimeout()
		{
			return TransactionManager.MaximumTimeout;
		}
	}
}
