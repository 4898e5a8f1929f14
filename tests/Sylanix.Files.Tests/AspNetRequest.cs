// Test helper: runs code inside a real ASP.NET request of Mono's System.Web.
// ApplicationHost.CreateApplicationHost makes an application domain rooted at AppRoot, the folder
// "webapp" in the test's output folder, whose bin holds copies of the output's assemblies
// (Server.MapPath(".") is AppRoot); each call makes a worker request that keeps what
// the response sends (status, headers, body), sets HttpContext.Current on it and runs the code there.
// The code crosses into that domain, so pass a static method or a lambda that captures nothing.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Web;
using System.Web.Hosting;

[Serializable]
public class AspNetResponse
{
    public int Status;
    public List<string[]> Headers = new List<string[]>();
    public byte[] Body;
    /// <summary>What the code run in the request returned.</summary>
    public string Value;

    /// <summary>Value of the first header of that name (case-insensitive), or null.</summary>
    public string Header(string name)
    {
        return Headers.Where(h => string.Equals(h[0], name, StringComparison.OrdinalIgnoreCase))
            .Select(h => h[1]).FirstOrDefault();
    }
}

public class AspNetRequest : MarshalByRefObject
{
    private static AspNetRequest host;
    private static readonly object gate = new object();

    /// <summary>The application's root folder.</summary>
    public static readonly string AppRoot = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webapp");

    /// <summary>Runs <paramref name="code"/> on <paramref name="argument"/> in a request for
    /// <paramref name="page"/> of the application; what it returns comes back as Value.</summary>
    public static AspNetResponse Run(Func<string, string> code, string argument = null, string page = "default.aspx")
    {
        lock (gate)
        {
            if (host == null)
            {
                string bin = Directory.CreateDirectory(Path.Combine(AppRoot, "bin")).FullName;
                foreach (string dll in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll"))
                    File.Copy(dll, Path.Combine(bin, Path.GetFileName(dll)), true);
                host = (AspNetRequest)ApplicationHost.CreateApplicationHost(typeof(AspNetRequest), "/", AppRoot);
            }
            return host.Execute(code, argument, page);
        }
    }

    public AspNetResponse Execute(Func<string, string> code, string argument, string page)
    {
        var request = new RecordingWorkerRequest(page);
        var context = new HttpContext(request);
        HttpContext.Current = context;
        try
        {
            try
            {
                request.Result.Value = code(argument);
            }
            catch (ThreadAbortException)
            {
                Thread.ResetAbort(); // Response.End() ends the request this way
            }
            context.Response.Flush();
        }
        finally
        {
            HttpContext.Current = null;
        }
        request.Result.Body = request.Body.ToArray();
        return request.Result;
    }

    public override object InitializeLifetimeService()
    {
        return null;
    }

    private class RecordingWorkerRequest : SimpleWorkerRequest
    {
        public readonly AspNetResponse Result = new AspNetResponse();
        public readonly MemoryStream Body = new MemoryStream();

        public RecordingWorkerRequest(string page) : base(page, "", TextWriter.Null) { }

        public override void SendStatus(int statusCode, string statusDescription)
        {
            Result.Status = statusCode;
        }

        public override void SendKnownResponseHeader(int index, string value)
        {
            Result.Headers.Add(new[] { GetKnownResponseHeaderName(index), value });
        }

        public override void SendUnknownResponseHeader(string name, string value)
        {
            Result.Headers.Add(new[] { name, value });
        }

        public override void SendResponseFromMemory(byte[] data, int length)
        {
            Body.Write(data, 0, length);
        }

        public override void SendResponseFromMemory(IntPtr data, int length)
        {
            var bytes = new byte[length];
            System.Runtime.InteropServices.Marshal.Copy(data, bytes, 0, length);
            Body.Write(bytes, 0, length);
        }

        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (var file = File.OpenRead(filename))
            {
                var bytes = new byte[length < 0 ? file.Length - offset : length];
                file.Seek(offset, SeekOrigin.Begin);
                Body.Write(bytes, 0, file.Read(bytes, 0, bytes.Length));
            }
        }
    }
}
