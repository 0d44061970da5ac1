// Reads one blob the way 003_part/src/SharedGlobals.vb GetMessageBlob does: the container is the first
// path segment of the stored blob URL, then Reset, Timeout, Account, AccessKey, ContainerName, GetBlob, BlobData.
// Usage: AzureBlobExample <blob URL> <blob name> [account] [access key]
// The Blob component asks its licence store first; without a licence key it refuses, and this prints that refusal.
using System;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 2) {
            Console.WriteLine("usage: AzureBlobExample <blob URL> <blob name> [account] [access key]");
            return 2;
        }
        string result = GetMessageBlob(args[1], args[0], args.Length > 2 ? args[2] : "", args.Length > 3 ? args[3] : "");
        Console.WriteLine(result);
        return result.StartsWith("Error:") ? 1 : 0;
    }

    static string GetMessageBlob(string name, string url, string account, string key)
    {
        try {
            string container = "";
            int pos = url.IndexOf('/', 8);
            if (pos >= 0) {
                container = url.Substring(pos + 1);
                pos = container.IndexOf('/');
                if (pos >= 0) container = container.Substring(0, pos);
            }
            nsoftware.InAzure.Blob blob = new nsoftware.InAzure.Blob();
            blob.Reset();
            blob.Timeout = 120;
            blob.Account = account;
            blob.AccessKey = key;
            blob.ContainerName = container;
            blob.GetBlob(name);
            return blob.BlobData.Length > 0 ? blob.BlobData : "Error:No Blob Data";
        }
        catch (Exception e) {
            return "Error:" + e.Message + " GetMessageBlob";
        }
    }
}
