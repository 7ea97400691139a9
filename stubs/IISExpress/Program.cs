// Stand-in for IIS Express (iisexpress.exe), which can't be had here. It reads the file named by
// /config:, takes the first site's http binding and physicalPath (expanding %VARIABLES%), and serves
// the files of that folder over HTTP on that binding until it is killed.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;

static class Program
{
    static int Main(string[] args)
    {
        string config = args.Where(a => a.StartsWith("/config:", StringComparison.OrdinalIgnoreCase))
            .Select(a => a.Substring("/config:".Length).Trim('"')).FirstOrDefault();
        if (config == null)
        {
            Console.Error.WriteLine("usage: iisexpress /config:<file>");
            return 1;
        }
        XElement site = XDocument.Load(config).Descendants("site").First();
        string[] binding = site.Descendants("binding").First(b => (string)b.Attribute("protocol") == "http")
            .Attribute("bindingInformation").Value.Split(':');
        string root = Environment.ExpandEnvironmentVariables(
            (string)site.Descendants("virtualDirectory").First().Attribute("physicalPath"))
            .Replace('\\', Path.DirectorySeparatorChar);
        string host = binding[2] == "" ? "+" : binding[2];

        var listener = new HttpListener();
        listener.Prefixes.Add("http://" + host + ":" + binding[1] + "/");
        listener.Start();
        Console.WriteLine("Serving " + root + " on port " + binding[1]);
        while (true)
        {
            HttpListenerContext context = listener.GetContext();
            string file = Path.Combine(root, Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart('/'));
            if (File.Exists(file))
            {
                byte[] body = File.ReadAllBytes(file);
                context.Response.ContentLength64 = body.Length;
                context.Response.OutputStream.Write(body, 0, body.Length);
            }
            else
            {
                context.Response.StatusCode = 404;
            }
            context.Response.Close();
        }
    }
}
