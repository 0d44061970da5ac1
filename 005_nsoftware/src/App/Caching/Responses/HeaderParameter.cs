/*
 * Parses header parameter text of name=value pairs into an ItemList of HeaderParameter items and
 * looks them up by name without regard to case. ParseParameters first splits the text with a
 * two-state scanner. It then merges numbered continuation parts (name*0, name*1, ...) into the
 * first part and strips a charset'language' prefix from names ending in '*'. A last pass
 * percent-decodes every value flagged as encoded, using its charset, before ContainsName and
 * FindValue search the list.
 */
using System;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
namespace App.Caching.Responses {
	internal sealed class HeaderParameter {
	private string name = "";
	private string value = "";
	/// <summary>
	/// Set during parsing for names ending in '*'; only values with this flag are decoded.
	/// </summary>
	private bool encoded = false;
	public HeaderParameter(string name, string value) {
		this.name = name;
		this.value = value;
	}
	  public void SetName(string name) {
		 this.name = name;
	  }
	  public string GetName() {
		 return name;
	  }
	  public void SetValue(string value) {
		 this.value = value;
	  }
	  public string GetValue() {
		 return value;
	  }
	  public bool MatchesName(string name) {
		 return Base64Helper.SameIgnoreCase(name, this.name);
	  }
	  public override string ToString() {
		 return name + "=\"" + value + "\"";
	  }
	  /// <summary>
	  /// Filled only when an encoded value starts with charset'language'; otherwise it stays null
	  /// when passed to decoding.
	  /// </summary>
	  private string charset;
	  private string language;
	  /// <summary>
	  /// Trims whitespace, then drops at most one leading and one trailing quote independently, so
	  /// "abc"  yields abc and "abc also yields abc.
	  /// </summary>
	  private static string ExtractToken(char[] chars, int start, int end, bool trim, bool unquote) {
		 if (trim) {
		    while (start < chars.Length && Char.IsWhiteSpace(chars[start])) start++;
		    while (end > start && Char.IsWhiteSpace(chars[end - 1])) end--;
		 }
		 if (unquote) {
		    if (start < end && chars[start] == '"') start++;
		    if (start < end && chars[end - 1] == '"') end--;
		 }
		 return new String(chars, start, end - start);
	  }
	  public static ItemList ParseParameterList(string text) {
		 return ParseParameters(text, ';');
	  }
	  /// <summary>
	  /// Reads the text as Latin-1 bytes. Each '%' hands the following two bytes to ParseHexByte
	  /// and skips them, while every other byte is copied unchanged. The collected bytes are then
	  /// turned into a string with the given charset.
	  /// </summary>
	  private static string DecodeValue(string text, string charset, string language) {
		 byte[] bytes = Base64Helper.Latin1Bytes(text);
		 ByteBuffer output = new ByteBuffer();
		 output.SetCharset(charset);
		 int pos = 0;
		 while (pos < bytes.Length) {
		    byte current = bytes[pos++];
		    if (current == (byte) '%') {
		       current = (byte) Base64Coder.ParseHexByte(bytes, pos);
		       pos += 2;
		    }
		    output.Append(current);
		 }
		 return output.GetString();
	  }
	  public static ItemList ParseParameters(string text, char separator) {
		 ItemList list = new ItemList();
		 // State 0 reads a name up to '='; state 1 reads a value up to an unquoted separator. A
		 // ';' in state 0 restarts the name, so any text before it that has no '=' is dropped.
		 int state = 0;
		 int start = 0;
		 int pos = 0;
		 string paramName = "";
		 string paramValue = "";
		 bool quoted = false;
		 char[] chars = new char[0];
		 if (text != null && text.Length > 0) {
		    chars = text.ToCharArray();
		 }
		 start = pos = 0;
		 while (pos < chars.Length) {
		    char ch = chars[pos];
		    switch (state) {
		       case 0: if (ch == ';') {
		          start = pos + 1;
		       }
		       else if (ch == '=') {
		          paramName = HeaderParameter.ExtractToken(chars, start, pos, true, false);
		          start = pos + 1;
		          state = 1;
		       }
		       break;
		       // Toggling on each quote keeps a separator inside "..." as part of the value.
		       case 1: if (ch == '"') {
		          quoted = !quoted;
		       }
		       else if (ch == separator && !quoted) {
		          paramValue = HeaderParameter.ExtractToken(chars, start, pos, true, true);
		          list.AddParameter(new HeaderParameter(paramName, paramValue));
		          start = pos + 1;
		          state = 0;
		       }
		       break;
		    }
		    pos++;
		 }
		 // The last value has no trailing separator, so it is added here; a trailing name without
		 // '=' is never added.
		 if (state == 1) {
		    paramValue = HeaderParameter.ExtractToken(chars, start, pos, true, true);
		    list.AddParameter(new HeaderParameter(paramName, paramValue));
		 }
		 string prefix = "";
		 string charsetText = "";
		 string languageText = "";
		 HeaderParameter first = null;
		 int index;
		 for (index = 0; index < list.Size(); index++) {
		    HeaderParameter param = (HeaderParameter) list.GetItem(index);
		    paramName = param.GetName();
		    paramValue = param.GetValue();
		    // A name like title*0* gives partIndex 5, prefix "title*" and stored name "title".
		    // Later parts such as title*1* start with that prefix and are folded into this one.
		    int partIndex = paramName.IndexOf("*0");
		    if (partIndex > 0) {
		       prefix = Base64Helper.SubstringRange(paramName, 0, partIndex + 1);
		       first = param;
		       param.SetName(Base64Helper.SubstringRange(paramName, 0, partIndex));
		    }
		    if (paramName.EndsWith("*")) {
		       // Continuation parts keep their number in the name, but the merge below deletes
		       // them. For example, the value utf-8''a%20 yields charset utf-8, an empty language
		       // and the value a%20.
		       if (partIndex < 0) {
		          param.SetName(Base64Helper.SubstringRange(paramName, 0, paramName.Length - 1));
		       }
		       int firstQuote = paramValue.IndexOf('\'', 0);
		       int secondQuote = paramValue.IndexOf('\'', firstQuote + 1);
		       if (firstQuote > 0 && secondQuote > firstQuote) {
		          charsetText = Base64Helper.SubstringRange(paramValue, 0, firstQuote);
		          languageText = Base64Helper.SubstringRange(paramValue, firstQuote + 1, secondQuote);
		          paramValue = Base64Helper.SubstringFrom(paramValue, secondQuote + 1);
		          param.charset = charsetText;
		          param.language = languageText;
		       }
		       param.encoded = true;
		       param.SetValue(paramValue);
		    }
		    // The part is either appended to the first part and removed, or it ends the group.
		    // Both cases decrement index so the item now at this position is visited again, the
		    // second time with no active group.
		    if (first != null && partIndex < 0) {
		       if (paramName.StartsWith(prefix)) {
		          first.SetValue(first.GetValue() + paramValue);
		          list.DeleteAt(index);
		       }
		       else {
		          first = null;
		          prefix = "";
		       }
		       index--;
		    }
		 }
		 // Runs after merging so the joined value of a split parameter is decoded as one, using
		 // the first part's charset. For example, title*0*=utf-8''a%20 and title*1*=b give title
		 // with a%20b before decoding.
		 for (index = 0; index < list.Size(); index++) {
		    HeaderParameter param = (HeaderParameter) list.GetItem(index);
		    if (param.encoded) param.DecodeExtendedValue();
		 }
		 return list;
	  }
	  public static bool ContainsName(ItemList list, string name) {
		 for (int index = 0; index < list.Size(); index++) {
		    HeaderParameter param = (HeaderParameter) list.GetItem(index);
		    if (param.MatchesName(name)) {
		       return true;
		    }
		 }
		 return false;
	  }
	  /// <summary>
	  /// Returns the first case-insensitive match, or an empty string when none matches, so use
	  /// ContainsName to tell a missing parameter from an empty one.
	  /// </summary>
	  public static string FindValue(ItemList list, string name) {
		 for (int index = 0; index < list.Size(); index++) {
		    HeaderParameter param = (HeaderParameter) list.GetItem(index);
		    if (param.MatchesName(name)) {
		       return param.GetValue();
		    }
		 }
		 return "";
	  }
	  private void DecodeExtendedValue() {
		 if (!encoded) return;
		 value = DecodeValue(value, charset, language);
	  }
	}
}
