// Stand-in for the Windows Phone device: starts the app as the phone does and takes the user's touches as typed
// commands, one a line (see README): tap A, type A TEXT, select A N, menu A ITEM, drag A DX, key A KEY, back,
// appbar N, appmenu N, ok, cancel, photo FILE, photo cancel, deactivate, activate, quit, screen. The end of the
// input closes the app as quit does.
using System;
using PhoneStandIn;

string token = null, pictures = null;
bool light = false;
for (int i = 0; i < args.Length; i++)
{
    if (args[i] == "--light") light = true;
    else if (args[i] == "--token" && i + 1 < args.Length) token = args[++i];
    else if (args[i] == "--pictures" && i + 1 < args.Length) pictures = args[++i];
    else
    {
        Console.Error.WriteLine("usage: PhoneHost [--light] [--token NAME] [--pictures DIR]");
        return 2;
    }
}

var phone = Phone.Start(typeof(PandorasWallet.App).Assembly, token, light, pictures);
Console.Write(phone.Screen());
string line;
while (!phone.Ended && (line = Console.ReadLine()) != null)
{
    if (line.Trim().Length == 0) continue;
    try { Console.Write(phone.Run(line)); }
    catch (Exception e) { Console.WriteLine("error: " + e.Message); }
}
if (!phone.Ended && phone.MessageBoxText == null) Console.Write(phone.Quit());
return 0;
