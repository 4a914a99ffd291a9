// Stand-in for the add-in maker's own run-time library, which no registry serves: the object the
// add-in keeps in PPLIB, with its log (a real log file) and its licence check. The licence check
// knows no key and answers "not licensed" always, so the evaluation limits stay in force.
using System;
using System.IO;

namespace PresentationPoint.Library
{
    public class Application
    {
        public Application(string programName)
        {
            Logging = new Logging(programName);
            Licensing = new Licensing();
        }

        public Logging Logging { get; }
        public Licensing Licensing { get; }
    }

    /// <summary>The add-in's log: one file in LogFolder, a line a message. Callers lock on this object.</summary>
    public class Logging
    {
        private readonly string _programName;

        public Logging(string programName)
        {
            _programName = programName;
            LogFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), programName, "Logs");
        }

        public string LogFolder { get; set; }

        public string LogFile { get { return Path.Combine(LogFolder, _programName + ".log"); } }

        public void Log(string message)
        {
            lock (this)
            {
                Directory.CreateDirectory(LogFolder);
                File.AppendAllText(LogFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " " + message + Environment.NewLine);
            }
        }
    }

    /// <summary>The licence check. No licence can be had here, so it never passes.</summary>
    public class Licensing
    {
        public bool IsLicensed() { return false; }
    }
}
