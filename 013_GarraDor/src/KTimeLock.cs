/*
 * Tracks a time-limited trial in values under a per-product registry key. The first and last run
 * times are stored as 8-byte FILETIME binaries, and the demo flag is one bit of a random DWORD.
 * Product should be set before other calls so that the accessor's key name is derived from
 * EncodedProduct. Remaining time counts from the first run time, and a clock more than six hours
 * behind the stored last run time yields zero minutes left.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;

namespace GarraDor
{
	public class KTimeLock
	{
		const uint DEMO_BIT = 1024;	// Bit 10

		/// <summary>
		/// These are the registry value names for the first run time, the last run time and the
		/// demo flag DWORD.
		/// </summary>
		const string REG_KEY_FIRST_TIME = "st";
		const string REG_KEY_LAST_TIME = "lt";
		const string REG_KEY_IS_DEMO = "dv";

		KTimeLockRegistryAccessor timelockRegistryAccessor = new KTimeLockRegistryAccessor();

		string product = null;
		public bool IsDemoVersion {
			get {
				// A key that cannot be opened or created counts as demo. A missing value reads as
				// the default DEMO_BIT, so it also counts as demo. Only bit 10 of the stored
				// number matters.
				if (!timelockRegistryAccessor.HasRegistryKey())
				{
					return true;
				}

				return (timelockRegistryAccessor.GetRegistryDWord(REG_KEY_IS_DEMO, DEMO_BIT) & DEMO_BIT) != 0;
			}
			set {
				// The stored DWORD is a random number from 0 to 499999 with bit 10 forced on or
				// off. For example, random 3 stores 1027 when value is true and 3 when it is
				// false.
				Random r = new Random();
				uint randomStuff = (uint)r.Next(0, 500000);
				if (value == true) {
					randomStuff |= DEMO_BIT;
				}
				else {
					randomStuff &= ~DEMO_BIT;
				}
				timelockRegistryAccessor.SetRegistryDWord(REG_KEY_IS_DEMO, randomStuff);
			}
		}

		public int DaysInTrialPeriod { get; set; }

		public string Product {
			get {
				return product;
			}
			// Setting a non-null name points the accessor at the key for its encoded form, so
			// values written before and after this call land in different keys.
			set {
				product = value;
				if (timelockRegistryAccessor != null && product != null) {
					timelockRegistryAccessor.EncodedProduct = EncodedProduct;
				}
			}
		}

		/// <summary>
		/// Sums the UTF-16 code units of Product and returns the total as decimal text; for "AB"
		/// that is 65 + 66, giving "131". Different names with equal sums share a key. Product must
		/// be non-null here.
		/// </summary>
		public string EncodedProduct {
			get {
				int i;
				int total = 0;

				string productName = Product;
				int length = productName.Length;
				char[] p = productName.ToCharArray();
				for (i = 0; i < length; ++i) {
					total += (int)p[i];
				}
				return total.ToString();  
			}
		}

		/// <summary>
		/// Writes the text "0" as a string value under the last-run name, replacing the binary time
		/// written by SetLastRunTime.
		/// </summary>
		public void MarkEndOfTrialInRegistry()
		{
			ulong zeroFakeLastTimeToForceDemoOff = 0;
			timelockRegistryAccessor.SetRegistryStringValue(REG_KEY_LAST_TIME, zeroFakeLastTimeToForceDemoOff.ToString());
		}

		public UInt64 GetNow()
		{
			// ToFileTime converts local now to UTC in 100-nanosecond ticks, the unit all stored
			// times use.
			return (ulong)DateTime.Now.ToFileTime();
		}

		public bool IsClockTurnedBack()
		{
			// Warn only if we detect the user setting time back before the product was last used
			if(!timelockRegistryAccessor.HasRegistryValue(REG_KEY_LAST_TIME))
			{
				return false;
			}
			DateTime lastRunDate = DateTime.FromFileTime((long)GetLastRunTime());
			// The six-hour slack lets small clock changes pass. For example, a last run stored 10
			// hours ahead of now counts as turned back, while 5 hours ahead does not.
			return DateTime.Now < lastRunDate.AddHours(-6); 
		}

		public UInt64 GetLastRunTime() 
		{
			ulong time;
			if (timelockRegistryAccessor.HasRegistryValue(REG_KEY_LAST_TIME)) 
			{
				time = timelockRegistryAccessor.GetRegistryUInt64ValueFromBinary(REG_KEY_LAST_TIME);
			}
			else 
			{
				time = 0;
			}
			return time;
		}

		public void SetLastRunTime() 
		{
			// A clock set back by more than six hours does not overwrite the stored last run time.
			if (!IsClockTurnedBack())
			{
				timelockRegistryAccessor.SetRegistryUInt64ValueAsBinary(REG_KEY_LAST_TIME, GetNow());
			}
		}

		public void SetLastRunTimeToValue(DateTime value)
		{
			timelockRegistryAccessor.SetRegistryUInt64ValueAsBinary(REG_KEY_LAST_TIME, (ulong)value.ToFileTime());
		}

		public void SetLastRunTimeIfUnset()
		{
			if (!timelockRegistryAccessor.HasRegistryValue(REG_KEY_LAST_TIME))
			{
				SetLastRunTime();
			}
		}

		public void SetFirstRunTimeIfUnset()
		{
			if (!timelockRegistryAccessor.HasRegistryValue(REG_KEY_FIRST_TIME))
			{
				SetFirstRunTime();
			}
		}

		public void ConditionallySetFirstRunTime() 
		{
			if (!timelockRegistryAccessor.HasRegistryValue(REG_KEY_FIRST_TIME)) {
				SetFirstRunTime();
			}
		}

		/// <summary>
		/// Starts the trial as a side effect if no first run time exists, so the read below always
		/// finds a value.
		/// </summary>
		public UInt64 GetFirstRunTime() {
			ConditionallySetFirstRunTime();
			return timelockRegistryAccessor.GetRegistryUInt64ValueFromBinary(REG_KEY_FIRST_TIME);
		}

		/// <summary>
		/// Reads without that side effect and returns 0 when the value is absent.
		/// GetDiagnosticLines uses this form, so reporting does not start the trial.
		/// </summary>
		public UInt64 RawGetFirstRunTime() 
		{
			ulong time;
			if (timelockRegistryAccessor.HasRegistryValue(REG_KEY_FIRST_TIME)) 
			{
				time = timelockRegistryAccessor.GetRegistryUInt64ValueFromBinary(REG_KEY_FIRST_TIME);
			}
			else 
			{
				time = 0;
			}
			return time;
		}

		private void SetFirstRunTime()
		{
			SetFirstRunTimeToValue(DateTime.Now);
		}

		private void SetFirstRunTimeToValue(DateTime firstRunTime)
		{
			ulong t = (ulong)firstRunTime.ToFileTime();
			timelockRegistryAccessor.SetRegistryUInt64ValueAsBinary(REG_KEY_FIRST_TIME, t);
		}

		public bool IsTrialPeriodStarted()
		{
			return timelockRegistryAccessor.HasRegistryValue(REG_KEY_FIRST_TIME);
		}

		public bool IsTrialPeriodExpired()
		{
			// With no last run time recorded, the trial never counts as expired, whatever
			// DaysInTrialPeriod says.
			if (!timelockRegistryAccessor.HasRegistryValue(REG_KEY_LAST_TIME)) {
				return false;
			}
			return MinutesLeftInTrialPeriod <= 0;
		}

		public int MinutesLeftInTrialPeriod {
			get {
				if (DaysInTrialPeriod > 0) {
					// Reading this property writes a first run time if none exists.
					ulong firstRunTime = GetFirstRunTime();
					ulong now = GetNow();

					if (IsClockTurnedBack())
					{
						return 0;
					}

					// One minute is 600000000 ticks of 100 ns. For example, a 30-day trial is
					// 43200 minutes; two days after the first run, 2880 have passed, leaving
					// 40320.
					int minutesSinceFirstRun = (int)((long)(now - firstRunTime) / 600000000L);
					int minutesLeftToRun = DaysInTrialPeriod * 24 * 60 - minutesSinceFirstRun;

					if (minutesLeftToRun < 0) {
						minutesLeftToRun = 0;
					}

					return minutesLeftToRun;
				}
				else {
					// A DaysInTrialPeriod of zero or less means no limit.
					return Int32.MaxValue;
				}
			}
		}

		public void SetFirstRuntimeToExpireInOneMinute()
		{
			// Example with DaysInTrialPeriod 30: adjust is 30 days minus one minute, and one more
			// minute is added back. The first run time becomes now minus 30 days plus two minutes,
			// so MinutesLeftInTrialPeriod then reads about 2.
			long timeToSet = DateTime.Now.ToFileTime();

			// Set time to 1 minute before expiration date
			long adjust = (10L * 1000 * 1000 * DaysInTrialPeriod * 24 * 60 * 60) - (10L * 1000 * 1000 * 60);
			DateTime newDate = DateTime.FromFileTime(timeToSet - adjust + 10L * 1000 * 1000 * 60);

			SetFirstRunTimeToValue(newDate);
		}

		public void SetFirstRuntimeToNDaysBeforeToday(int daysBeforeToday)
		{
			DateTime firstRunTime = DateTime.Now;
			firstRunTime = firstRunTime.AddDays(-daysBeforeToday);

			SetFirstRunTimeToValue(firstRunTime);
		}

		public List<string> GetDiagnosticLines()
		{
			List<string> diagnosticLines = new List<string>();
			string line = string.Format("First run time (raw registry {0}) = [{1}]",
				REG_KEY_FIRST_TIME, timelockRegistryAccessor.GetRegistryStringValueForDisplay(REG_KEY_FIRST_TIME));
			diagnosticLines.Add(line);
			line = string.Format("Last run time (raw registry {0}) = [{1}]",
				REG_KEY_LAST_TIME, timelockRegistryAccessor.GetRegistryStringValueForDisplay(REG_KEY_LAST_TIME));
			diagnosticLines.Add(line);
			string isDemo = timelockRegistryAccessor.GetRegistryStringValueForDisplay(REG_KEY_IS_DEMO);
			line = string.Format("Is demo (raw registry {0}) = [{1}]",
				REG_KEY_IS_DEMO, isDemo);
			diagnosticLines.Add(line);
			if (isDemo != null)
			{
				try
				{
					// GetRegistryStringValueForDisplay returns a DWORD as decimal text, which is
					// shown again in hex here. Other forms, such as hyphenated byte strings, fail
					// to parse and add no hex line.
					isDemo = int.Parse(isDemo).ToString("X");
					line = string.Format("Is demo (raw registry dv as hex) = [0x{0}]", isDemo);
					diagnosticLines.Add(line);
				}
				catch
				{
					isDemo = "Unable to parse";
				}

			}

			// An absent value reads as 0 ticks and formats as the FILETIME epoch.
			string timeFormat = DateTime.FromFileTime((long)RawGetFirstRunTime()).ToString();
			line = string.Format("First run time (formatted) = {0}", timeFormat);
			diagnosticLines.Add(line);

			string sTime = DateTime.FromFileTime((long)GetLastRunTime()).ToString();
			line = string.Format("Last run time (formatted) = {0}", sTime);
			diagnosticLines.Add(line);

			{
				bool isStarted = IsTrialPeriodStarted();
				line = string.Format("Is trial period started (boolean) = {0}", isStarted);
				diagnosticLines.Add(line);
			}
			{

				bool isTrialPeriodExpired = IsTrialPeriodExpired();
				line = string.Format("Is trial period expired (boolean) = {0}", isTrialPeriodExpired);
				diagnosticLines.Add(line);
			}
			{
				line = string.Format("Is demo (boolean) = [{0}]", IsDemoVersion);
				diagnosticLines.Add(line);
			}
			{
				line = string.Format("Product = [{0}]", Product);
				diagnosticLines.Add(line);
			}
			{
				line = string.Format("Encoded product = [{0}]", EncodedProduct);
				diagnosticLines.Add(line);
			}
			{
				line = string.Format("Minutes left in trial period = [{0}].", MinutesLeftInTrialPeriod);
				diagnosticLines.Add(line);
				line = string.Format("Hours left in trial period = [{0}].", MinutesLeftInTrialPeriod / 60.0);
				diagnosticLines.Add(line);
				line = string.Format("Days left in trial period = [{0}].", MinutesLeftInTrialPeriod / (24 * 60.0));
				diagnosticLines.Add(line);
			}

		 	return diagnosticLines;
		}

		/// <summary>
		/// Removes the three values but leaves the key itself in place.
		/// </summary>
		public void CleanDemoVersionRegistryStuff()
		{
			timelockRegistryAccessor.RemoveRegistryValue(REG_KEY_IS_DEMO);
			timelockRegistryAccessor.RemoveRegistryValue(REG_KEY_LAST_TIME);
			timelockRegistryAccessor.RemoveRegistryValue(REG_KEY_FIRST_TIME);
		}
	}
}
