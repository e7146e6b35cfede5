using System;
using nsoftware.IPWorks;

// Prints the elements and the text of an XML file, indented by depth, with the Xmlp component.
// Usage: mono example.exe FILE.xml
class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 1)
        {
            Console.Error.WriteLine("usage: example FILE.xml");
            return 2;
        }
        var xmlp = new Xmlp();
        int depth = 0;
        xmlp.OnStartElement += (s, e) => Console.WriteLine(new string(' ', 2 * depth++) + "<" + e.QName + ">");
        xmlp.OnEndElement += (s, e) => depth--;
        xmlp.OnCharacters += (s, e) => { if (e.Text.Trim().Length > 0) Console.WriteLine(new string(' ', 2 * depth) + e.Text.Trim()); };
        try
        {
            xmlp.ParseFile(args[0]);
        }
        catch (IPWorksException e)
        {
            Console.Error.WriteLine("error " + e.Code + ": " + e.Message);
            return 1;
        }
        return 0;
    }
}
