// Phone stand-in: the console. It starts the app on the phone driver, prints the screen, and reads the
// user's commands (see Phone.Help) until `quit` or the end of input.
using System;
using ObleVex.Device;

using var phone = new Phone();
phone.Start();
Console.WriteLine(phone.Screen());
Console.WriteLine(Phone.Help);
string line;
while (!phone.IsOff && (line = Console.ReadLine()) != null)
    Console.WriteLine(phone.Run(line));
