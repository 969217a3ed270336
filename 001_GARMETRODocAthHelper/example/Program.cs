using System;
using GARMETRO.DocAth.Helper;

// Uploads one file through the helper.
// Usage: Example <service url> <user> <component> <ou> <protocol> <source folder> <file name> [overwrite option] [destination]
class Program
{
    static int Main(string[] args)
    {
        var helper = new GarmetroDocAthHelper
        {
            DocAttachWebServiceURL = args[0],
            User = args[1],
            ComponentId = args[2],
            Ouid = args[3],
            Protocol = args[4],
            SourcePath = args[5],
            FileName = args[6],
            ActionIfFileExists = args.Length > 7 ? args[7] : null,
            Actual_Dest_path = args.Length > 8 ? args[8] : null,
        };
        try
        {
            Console.WriteLine("Uploaded: " + helper.UploadDocument());
            return 0;
        }
        catch (Exception e)
        {
            Console.WriteLine("Error: " + e.Message);
            return 1;
        }
    }
}
