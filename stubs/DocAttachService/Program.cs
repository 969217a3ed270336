// Replacement for the document-attachment configuration web service: a WCF service on this machine
// that implements the client's contract and answers GetInt_docath_get_configservice from a data
// file, read anew for each request, one line a component:
// component|server type|server name|destination path|sub folder|upload user|upload password|overwrite option
// An unknown component gets every field empty.
// Usage: DocAttachService <url> <data file>
using System;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading;
using GarmetroDocAttachServiceProxy.GarmetroDocAttachService;

class DocAttachService : Docattach_latestSrv
{
    static string dataFile;

    public GetInt_docath_get_configserviceResponse GetInt_docath_get_configservice(GetInt_docath_get_configserviceRequest request)
    {
        var query = request.Int_docath_get_configservice__hseg_In;
        var row = File.ReadLines(dataFile).Select(line => line.Split('|'))
            .FirstOrDefault(f => f.Length == 8 && f[0] == query.Ctxt_docath_component && f[1] == query.Servertype) ?? Enumerable.Repeat("", 8).ToArray();
        return new GetInt_docath_get_configserviceResponse
        {
            Int_docath_get_configservice__hseg_Out = new Int_docath_get_configservice__hseg_Out
            {
                Servername = row[2], Def_dest_pat = row[3], Subfolder = row[4], Upload_username = row[5], Upload_pwd = row[6], Actioniffileexist = row[7],
            },
        };
    }

    static void Main(string[] args)
    {
        dataFile = args[1];
        var host = new ServiceHost(typeof(DocAttachService), new Uri(args[0]));
        host.AddServiceEndpoint(typeof(Docattach_latestSrv), new BasicHttpBinding(), "");
        host.Open();
        Console.WriteLine("Document-attachment service stand-in listening on " + args[0]);
        Thread.Sleep(Timeout.Infinite);
    }
}
