/*
 * Holds one name and a string value that can grow by appending, with the name matched without
 * regard to case.
 */
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
namespace App.Caching.Responses {
	internal sealed class NameValuePair : DescriptiveObjectBase {
	public NameValuePair() : this("", "") {
	}
	private string name = "";
	private string value = "";
	public NameValuePair(string name, string value) {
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
	  /// <summary>
	  /// Joins with a single space unless the value is still empty: "a" then "b" gives "a b".
	  /// </summary>
	  public void AppendValue(string text) {
		 if (value.Length > 0) {
		    value += " ";
		 }
		 value += text;
	  }
	  public bool MatchesName(string name) {
		 return Base64Helper.SameIgnoreCase(name, this.name);
	  }
	}
}
