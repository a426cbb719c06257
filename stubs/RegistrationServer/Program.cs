// Stand-in for the camera program's online registration server: it answers each registration request (POST with
// the program, version and e-mail) with 403 and {"Result":"refused"}, so no registration key is ever issued.
// Usage: RegistrationServer [prefix]   (default http://127.0.0.1:8790/; point RegistrationService at <prefix>register)
using System.Net;
using System.Text;

string prefix = args.Length > 0 ? args[0] : "http://127.0.0.1:8790/";
using var listener = new HttpListener();
listener.Prefixes.Add(prefix);
listener.Start();
Console.WriteLine($"Registration server stand-in on {prefix}: every registration is refused.");
while (listener.IsListening)
{
    var context = await listener.GetContextAsync();
    using (var reader = new StreamReader(context.Request.InputStream, context.Request.ContentEncoding))
        Console.WriteLine($"{context.Request.HttpMethod} {context.Request.Url?.AbsolutePath}: {await reader.ReadToEndAsync()} -> refused");
    byte[] body = Encoding.UTF8.GetBytes("{\"Result\":\"refused\"}");
    context.Response.StatusCode = (int)HttpStatusCode.Forbidden;
    context.Response.ContentType = "application/json";
    await context.Response.OutputStream.WriteAsync(body);
    context.Response.Close();
}
