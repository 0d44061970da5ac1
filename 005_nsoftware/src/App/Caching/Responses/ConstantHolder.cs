/*
 * Holds internal support types: a holder whose static constructor assigns 0, 1 and 2 to three
 * static members inherited from ClientBase before the holder is first used, a static
 * string-to-integer table, and a command interface for writing bytes, text, resources, records,
 * lists and diagnostics and raising coded errors.
 */
using System.Collections.Generic;
namespace App.Caching.Responses {
	internal sealed class ConstantHolder : ClientBase {
		static ConstantHolder() {
			R = 0;
			y = 1;
			L = 2;
		}
	}
	internal sealed class EventNameTable {
		/// <summary>
		/// Never assigned here, so it stays null until other code sets it.
		/// </summary>
		internal static Dictionary<string, int> Entries;
	}
	internal interface ITableCommands {
		void WriteBytes(byte[] data);
		void WriteText(string text);
		void WriteResource(string name, string value, string type, bool flag);
		void WriteMessage(string message);
		void RaiseError(int code, string description);
		void WriteList(string name, string[] values);
		void WriteWarning(string message);
		void WriteNote(string message);
		void WriteDebug(string message);
		void WriteKeyValue(string key, string value);
		void WriteRecord(string name, string value, string type, bool flag);
		void WriteDetail(string name, string value);
	}
}
