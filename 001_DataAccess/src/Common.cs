using System;
using System.Configuration;
using System.Diagnostics;
using System.Net.Mail;

namespace Common
{
    /// <summary>
    /// Settings and services shared by the programs of the batch management system: the BMS
    /// connection string, the start watch limit and the SMTP settings come from the appSettings of
    /// the running program's config file.
    /// </summary>
    public class Common
    {
        public enum JobType
        {
            SubmitJob = 1
        }

        public enum JournalEntryType
        {
            LogError = 1,
            ErrorEntry = 2,
            Error = 3,
            Fehler = 4
        }

        public enum LastRun
        {
            Ok = 1,
            Failed = 2
        }

        public enum StartParameterType
        {
            Parameter = 1
        }

        public string DSN
        {
            get { return ConfigurationManager.AppSettings["DSN"]; }
        }

        /// <summary>
        /// Minutes a job may take to start before GetFailedStartJobs reports it.
        /// </summary>
        public int MaximalStartDuration
        {
            get { return Convert.ToInt32(ConfigurationManager.AppSettings["MaximalStartDuration"]); }
        }

        public void SendMail(string receiver, string subject, string body)
        {
            var settings = ConfigurationManager.AppSettings;
            using (var client = new SmtpClient(settings["SmtpServer"], Convert.ToInt32(settings["SmtpPort"])))
            {
                client.Send(new MailMessage(settings["MailSender"], receiver, subject, body));
            }
        }

        public void Log(string source, string text, EventLogEntryType type)
        {
            EventLog.WriteEntry(source, text, type);
        }
    }
}
