// Stand-in for the main program (HI.StartUp.X64.exe / HI.StartUp.X86.exe) that the launchers
// start: it prints that it ran, with its arguments, and appends the same line to
// HI.StartUp.log in its working directory.
using System;
using System.IO;

static class Program
{
    static void Main(string[] args)
    {
        var line = "HI.StartUp ran: " + string.Join(" ", args);
        Console.WriteLine(line);
        File.AppendAllText("HI.StartUp.log", line + Environment.NewLine);
    }
}
