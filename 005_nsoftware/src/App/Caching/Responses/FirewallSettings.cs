/*
 * Holds firewall connection settings (host, port, type, user, password, authorization and
 * auto-detect), which can only be changed while SetConnected has left the connected flag false.
 * Every setter checks that flag first and throws StorageException 211 while it is set, so callers
 * must configure before connecting or clear the flag first. Setting the user or password rebuilds
 * the authorization text from both values, and setting the type fills in a default port when none
 * has been set yet.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
namespace App.Caching.Responses {
	internal sealed class FirewallSettings : DescriptiveObjectBase 
	{
	/// <summary>
	/// Changed only through SetConnected; while true, every setter rejects changes.
	/// </summary>
	private bool connected = false;
	private string authorization = "";
	private string host = "";
	private string password = "";
	private int port = 0;
	private int firewallType = 0;
	private string user = "";
	private bool autoDetect = false;
	public FirewallSettings() {
	}
	  public string GetAuthorization() {
		 return authorization;
	  }
	  public string GetHost() {
		 return host;
	  }
	  public string GetPassword() {
		 return password;
	  }
	  public int GetPort() {
		 return port;
	  }
	  public int GetFirewallType() {
		 return firewallType;
	  }
	  public string GetUser() {
		 return user;
	  }
	  public bool IsConnected() {
		 return connected;
	  }
	  public bool GetAutoDetect() {
		 return autoDetect;
	  }
	  public void SetAuthorization(string value) {
		 if (connected) {
		    throw new StorageException(211, "Cannot change Firewall Authorization while connected.");
		 }
		 // A later SetUser or SetPassword recomputes and overwrites this value, so an explicit
		 // authorization survives only if it is set after them.
		 authorization = value == null ? Defaults.EmptyText : value;
	  }
	  public void SetHost(string value) {
		 if (connected) {
		    throw new StorageException(211, "Cannot change Firewall Host while connected.");
		 }
		 host = value == null ? Defaults.EmptyText : value;
	  }
	  public void SetPassword(string value) {
		 if (connected) {
		    throw new StorageException(211, "Cannot change Firewall Password while connected.");
		 }
		 password = value == null ? Defaults.EmptyText : value;
		 UpdateAuthorization();
	  }
	  public void SetPort(int value) {
		 if (connected) {
		    throw new StorageException(211, "Cannot change Firewall Port while connected.");
		 }
		 port = value;
	  }
	  public void SetFirewallType(int value) {
		 if (connected) {
		    throw new StorageException(211, "Cannot change Firewall Type while connected.");
		 }
		 firewallType = value;
		 // Only a port still at zero gets a default: type 1 gives 80 and any other type gives
		 // 1080. A port set earlier with SetPort is kept.
		 if (port == 0) {
		    port = value == 1 ? 80 : 1080;
		 }
	  }
	  public void SetUser(string value) {
		 if (connected) {
		    throw new StorageException(211, "Cannot change Firewall User while connected.");
		 }
		 user = value == null ? Defaults.EmptyText : value;
		 UpdateAuthorization();
	  }
	  public void SetAutoDetect(bool value) {
		 if (connected) {
		    throw new StorageException(211, "Cannot change Firewall AutoDetect while connected.");
		 }
		 autoDetect = value;
	  }
	  /// <summary>
	  /// Builds the text "user:password" as UTF-8, runs it through the coder and stores the coder's
	  /// result as text. When both are empty, the authorization is cleared instead. For example,
	  /// user "u" with an empty password encodes "u:".
	  /// </summary>
	  private void UpdateAuthorization() {
		 if (user.Length == 0 && password.Length == 0) {
		    authorization = Defaults.EmptyText;
		    return;
		 }
		 Base64Coder encoder = new Base64Coder(null, new Object());
		 encoder.direction = 1;
		 encoder.LoadInput(Base64Helper.ToUtf8(user + ":" + password));
		 try {
		    encoder.Process(2);
		 }
		 catch (StorageException) {
		 }
		 authorization = Base64Helper.GetString(encoder.GetResult());
	  }
	  public void SetConnected(bool value) {
		 connected = value;
	  }
	}
}
