/*
 * Holds one date and time as separate integer fields, fills them by splitting an HTTP-style or
 * ISO-style date string into tokens, and writes them back out through a pattern of repeated
 * letters. Parse picks a tokenizer. The tokenizer stores each non-empty token into the next field,
 * using a running ParseState counter to choose which field. FormatPattern reads the same fields.
 * The name tables that it and the HTTP parser look up are filled only by InitializeNames, so that
 * call must come first. Fields that a parse does not reach keep their earlier values.
 */
namespace App.Caching.Responses {
	using System;
	using System.Net.Sockets;

	internal sealed class DateTimeFormatter {

		/// <summary>
		/// Output holds the last text given to Parse; FormatPattern copies it into its output only
		/// when the pattern is empty.
		/// </summary>
		protected internal TextBuilder Output = new TextBuilder();
		protected internal NameTable TwoLetterDayNames = new NameTable();
		protected internal NameTable DayNames = new NameTable();
		protected internal NameTable AbbreviatedDayNames = new NameTable();
		protected internal NameTable AbbreviatedMonthNames = new NameTable();
		protected internal NameTable MonthNames = new NameTable();
		protected internal int Year;
		protected internal int Month;
		protected internal int Day;
		protected internal int Hour;
		protected internal int Minute;
		protected internal int Second;
		/// <summary>
		/// DayOfWeek indexes the day tables from 0 for Sunday to 6 for Saturday. Month runs from 1
		/// and is looked up in the month tables at Month - 1.
		/// </summary>
		protected internal int DayOfWeek;
		/// <summary>
		/// ParseState counts the fields already stored during a parse and picks which field the
		/// next token fills.
		/// </summary>
		protected internal int ParseState;

		/// <summary>
		/// The tables are cleared before adding, so repeat calls leave each table with 12 months or
		/// 7 days rather than duplicates. The order of the adds matters: each name's position is
		/// the index FormatPattern uses and the value StoreHttpDateField gets back from IndexOf.
		/// </summary>
		public void InitializeNames() {
			
			this.MonthNames.Clear();
			this.AbbreviatedMonthNames.Clear();
			this.TwoLetterDayNames.Clear();
			this.AbbreviatedDayNames.Clear();
			this.DayNames.Clear();

			this.MonthNames.Add("January");
			this.MonthNames.Add("February");
			this.MonthNames.Add("March");
			this.MonthNames.Add("April");
			this.MonthNames.Add("May");
			this.MonthNames.Add("June");
			this.MonthNames.Add("July");
			this.MonthNames.Add("August");
			this.MonthNames.Add("September");
			this.MonthNames.Add("October");
			this.MonthNames.Add("November");
			this.MonthNames.Add("December");

			this.AbbreviatedMonthNames.Add("Jan");
			this.AbbreviatedMonthNames.Add("Feb");
			this.AbbreviatedMonthNames.Add("Mar");
			this.AbbreviatedMonthNames.Add("Apr");
			this.AbbreviatedMonthNames.Add("May");
			this.AbbreviatedMonthNames.Add("Jun");
			this.AbbreviatedMonthNames.Add("Jul");
			this.AbbreviatedMonthNames.Add("Aug");
			this.AbbreviatedMonthNames.Add("Sep");
			this.AbbreviatedMonthNames.Add("Oct");
			this.AbbreviatedMonthNames.Add("Nov");
			this.AbbreviatedMonthNames.Add("Dec");

			this.TwoLetterDayNames.Add("Su");
			this.TwoLetterDayNames.Add("Mo");
			this.TwoLetterDayNames.Add("Tu");
			this.TwoLetterDayNames.Add("We");
			this.TwoLetterDayNames.Add("Th");
			this.TwoLetterDayNames.Add("Fr");
			this.TwoLetterDayNames.Add("Sa");

			this.AbbreviatedDayNames.Add("Sun");
			this.AbbreviatedDayNames.Add("Mon");
			this.AbbreviatedDayNames.Add("Tue");
			this.AbbreviatedDayNames.Add("Wed");
			this.AbbreviatedDayNames.Add("Thu");
			this.AbbreviatedDayNames.Add("Fri");
			this.AbbreviatedDayNames.Add("Sat");

			this.DayNames.Add("Sunday");
			this.DayNames.Add("Monday");
			this.DayNames.Add("Tuesday");
			this.DayNames.Add("Wednesday");
			this.DayNames.Add("Thursday");
			this.DayNames.Add("Friday");
			this.DayNames.Add("Saturday");
		}
		
		/// <summary>
		/// Groups the pattern into runs of one repeated character and emits one piece per run. For
		/// "dd MMM yyyy" with 5 March 2024, the runs dd, space, MMM, space and yyyy give "05 Mar
		/// 2024". The method always returns 0.
		/// </summary>
		public int FormatPattern(TextBuilder output, string pattern) {
			 int result = 0;
			 int hour12 = 0;
			 TextBuilder format = new TextBuilder();
			 format.Set(pattern);
			 // With an empty pattern the loop below does nothing, so the output becomes the last
			 // parsed input text.
			 if (format.Length() <= 0) {
			 	output.Set(this.Output.Text());
			 }
			 for (int n = 0; n < format.Length(); n++) {
			 	int count = 1;
			 	char ch = format.CharAt(n);
			 	// Counts the run: for "yyyy" this leaves n on the last y and count at 4.
			 	while (n + 1 < format.Length() && format.CharAt(n + 1) == ch) {
			 		n++;
			 		count++;
			 	}
			 	char symbol = ch;
			 	switch (symbol) {
			 		case 'A':
			 		case 'a':
			 			// One letter gives A or P, and two or more give AM or PM. Hours 0 to 11
			 			// count as morning.
			 			switch (count) {
			 				case 1:
			 					output.Append(this.Hour < 12 ? "A" : "P");
			 					break;
			 				default:
			 					output.Append(this.Hour < 12 ? "AM" : "PM");
			 					break;
			 			}
			 			break;
			 		case 'D':
			 			// Run length selects the name form: D gives "Fr", DD gives "Fri", and DDD
			 			// or longer gives "Friday".
			 			switch (count) {
			 				case 1:
			 					output.Append(this.TwoLetterDayNames.Get(this.DayOfWeek));
			 					break;
			 				case 2:
			 					output.Append(this.AbbreviatedDayNames.Get(this.DayOfWeek));
			 					break;
			 				default:
			 					output.Append(this.DayNames.Get(this.DayOfWeek));
			 					break;
			 			}
			 			break;
			 		case 'd':
			 			// Widths above 2 are capped, so "ddd" still writes day 7 as "07".
			 			this.AppendNumber(output, this.Day, Min(count, 2), '0', false);
			 			break;
			 		case 'H':
			 			this.AppendNumber(output, this.Hour, Min(count, 2), '0', false);
			 			break;
			 		case 'h':
			 			// Converts to a 12-hour clock: hour 0 and hour 12 both print as 12, and 13
			 			// prints as 1.
			 			hour12 = this.Hour > 12 ? this.Hour - 12 : this.Hour;
			 			if (hour12 == 0) this.AppendNumber(output, 12, Min(count, 2), '0', false); else this.AppendNumber(output, hour12, Min(count, 2), '0', false);
			 			break;
			 		case 'M':
			 			switch (count) {
			 				case 1:
			 				case 2:
			 					// Widening to 2 for months 10 to 12 keeps truncation from cutting
			 					// them. With "M", month 11 would otherwise be cut to its last
			 					// digit "1", while month 3 still prints as "3".
			 					if (!(this.Month <= 9)) count = 2;
			 					this.AppendTruncated(output, this.Month, Min(count, 2), '0');
			 					break;
			 				case 3:
			 					output.Append(this.AbbreviatedMonthNames.Get(this.Month - 1));
			 					break;
			 				default:
			 					output.Append(this.MonthNames.Get(this.Month - 1));
			 					break;
			 			}
			 			break;
			 		case 'm':
			 			this.AppendNumber(output, this.Minute, Min(count, 2), '0', false);
			 			break;
			 		case 's':
			 			this.AppendNumber(output, this.Second, Min(count, 2), '0', false);
			 			break;
			 		case 'Y':
			 		case 'y':
			 			// One to three letters keep the last two digits, so 2024 gives "24". Four
			 			// or more letters keep up to four digits.
			 			switch (count) {
			 				case 1:
			 				case 2:
			 				case 3:
			 					this.AppendTruncated(output, this.Year, 2, '0');
			 					break;
			 				default:
			 					this.AppendTruncated(output, this.Year, Min(count, 4), '0');
			 					break;
			 			}
			 			break;
			 		case 'Z':
			 		case 'z':
			 			// Writes "GMT" whatever the stored fields hold; no offset is applied.
			 			output.Append("GMT");
			 			break;
			 		default:
			 			// Any other character, such as '-', ':' or a space, is copied as many
			 			// times as it appeared in the run.
			 			while (count-- > 0) {
			 				output.Append(ch);
			 			}
			 			break;
			 	}
			}
			return result;
		}

		private static int Min(int value,int limit) {
			 return value <= limit ? value : limit;
		}

		private int AppendTruncated(TextBuilder output,int value,int width,char padding) {
			 return this.AppendNumber(output, value, width, padding, true);
		}

		/// <summary>
		/// Writes a minus sign for negatives, then padding up to width, then the digits; value 7 at
		/// width 2 gives "07". With truncate set and more digits than width, only the last width
		/// digits remain. Padding happens only when there are fewer digits than width, and
		/// truncation only when there are more, so the two never both apply.
		/// </summary>
		private int AppendNumber(TextBuilder output,int value,int width,char padding,bool truncate) {
			 TextBuilder digits = new TextBuilder();
			 if (value < 0) {
			 	output.Append("-");
			 	value = -value;
			 }
			 digits.Append(value);
			 // Runs width minus the digit count times, and zero times when the digits already fill
			 // width.
			 for (int index = 0; index < width - digits.Length(); index++) {
			 	output.Append(padding);
			 }
			 if (truncate && width < digits.Length()) {
			 	digits.KeepFrom(digits.Length() - width);
			 }
			 return output.Append(digits.Text());
		}

		public void Parse(string text, bool isHttpDate) {
			if (isHttpDate == true) {
				this.ParseHttpDate(text);
			} else {
				this.ParseIsoDate(text);
			}
		}

		/// <summary>
		/// Splits on comma, space and colon. "Sun, 06 Nov 1994 08:49:37 GMT" stores Sun, 06, Nov,
		/// 1994, 08, 49 and 37 in that order. The closing GMT has no separator after it, so it
		/// stays in the token unstored.
		/// </summary>
		private void ParseHttpDate(string text) {
			 this.Output.Set(text);
			 TextBuilder token = new TextBuilder();
			 this.ParseState = 0;
			 for (int i = 0; i < this.Output.Length(); i++) {
			 	char ch = this.Output.CharAt(i);
			 	switch (ch) {
			 		case ',':
			 		case ' ':
			 		case ':':
			 			this.StoreHttpDateField(token);
			 			break;
			 		default:
			 			token.Append(ch);
			 			break;
			 	}
			 }
		}

		/// <summary>
		/// Splits on '-', 'T', ':' and 'Z', so "2024-03-15T10:20:30Z" fills year, month, day, hour,
		/// minute and second. Without the closing Z, the seconds token is never stored.
		/// </summary>
		private void ParseIsoDate(string text) {
			 this.Output.Set(text);
			 TextBuilder token = new TextBuilder();
			 this.ParseState = 0;
			 for (int i = 0; i < this.Output.Length(); i++) {
			 	char ch = this.Output.CharAt(i);
			 	switch (ch) {
			 		case '-':
			 		case 'T':
			 		case ':':
			 		case 'Z':
			 			this.StoreIsoDateField(token);
			 			break;
			 		default:
			 			token.Append(ch);
			 			break;
			 	}
			 }
		}

		private void StoreHttpDateField(TextBuilder token) {
			 // Empty tokens, as between ", " or between two spaces, return before ParseState
			 // moves, so runs of separators do not shift the fields.
			 if (token.Length() == 0) return;
			 switch (this.ParseState) {
			 	case 0:
			 		// Day and month names are looked up in the abbreviated tables, so
			 		// InitializeNames must have run first. The month position is shifted by one so
			 		// that January becomes 1.
			 		this.DayOfWeek = this.AbbreviatedDayNames.IndexOf(token.Text());
			 		break;
			 	case 1:
			 		this.Day = token.ToInt();
			 		break;
			 	case 2:
			 		this.Month = this.AbbreviatedMonthNames.IndexOf(token.Text()) + 1;
			 		break;
			 	case 3:
			 		this.Year = token.ToInt();
			 		break;
			 	case 4:
			 		this.Hour = token.ToInt();
			 		break;
			 	case 5:
			 		this.Minute = token.ToInt();
			 		break;
			 	case 6:
			 		this.Second = token.ToInt();
			 		break;
			 }
			 token.Clear();
			 // States beyond 6 match no case, so extra tokens only advance the counter.
			 this.ParseState++;
		}

		private void StoreIsoDateField(TextBuilder token) {
			 if (token.Length() == 0) return;
			 switch (this.ParseState) {
			 	case 0:
			 		this.Year = token.ToInt();
			 		break;
			 	case 1:
			 		this.Month = token.ToInt();
			 		break;
			 	case 2:
			 		this.Day = token.ToInt();
			 		// The day of week is derived as soon as the day arrives, from the year and
			 		// month stored by the two earlier tokens.
			 		this.DayOfWeek = ComputeDayOfWeek(this.Year, this.Month, this.Day);
			 		break;
			 	case 3:
			 		this.Hour = token.ToInt();
			 		break;
			 	case 4:
			 		this.Minute = token.ToInt();
			 		break;
			 	case 5:
			 		this.Second = token.ToInt();
			 		break;
			 }
			 token.Clear();
			 this.ParseState++;
		}

		/// <summary>
		/// Returns 0 for Sunday through 6 for Saturday, matching the day tables. January and
		/// February are counted in the previous year. For 2024-03-15: 2024 + 506 - 20 + 5 + 2 + 15
		/// = 2532, and 2532 % 7 = 5, which is Friday.
		/// </summary>
		private static int ComputeDayOfWeek(int year, int month, int day) {
			 int[] offsets = new int[]{0,3,2,5,0,3,5,1,4,6,2,4};
			 if (month < 3) {
			 	year--;
			 }
			 return (year + year / 4 - year / 100 + year / 400 + offsets[month - 1] + day) % 7;
		}
	}
}
