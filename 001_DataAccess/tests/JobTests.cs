/*
 * Exercises DataAccess.Job against the database named by the DSN setting, and parallel test runs
 * are switched off for the assembly. Each test instance inserts a programm row under a random id
 * from 1000 to 999999 and creates its jobs and notifications under that id. Query opens a
 * connection per statement and binds its values in order as @p0, @p1 and so on; Scalar, NewJob,
 * NewNotification and Counter build on it, and Notifications loads what SendNotification then
 * works through. The mail test answers as an SMTP server on loopback port 2526 itself, so the SMTP
 * settings have to point there.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using DataAccess;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DataAccess.Tests
{
    /// <summary>DataAccess.Job on the bms database through the SQL Server stand-in.</summary>
    public class JobTests
    {
        /// <summary>
        /// Shared by all instances; xUnit builds a new instance for each test, so each test draws a
        /// fresh program id.
        /// </summary>
        static readonly Random random = new Random();
        readonly Common.Common common = new Common.Common();
        readonly int programmId = random.Next(1000, 1000000);

        public JobTests()
        {
            Query("insert into programm (programmid, programmname) values (@p0, @p1)", programmId, "Prog" + programmId);
        }

        DataTable Query(string sql, params object[] values)
        {
            using (var conn = new SqlConnection(common.DSN))
            using (var cmd = new SqlCommand(sql, conn))
            {
                // A null value is bound as DBNull.Value, because SqlClient treats a parameter
                // whose Value is null as not supplied and fails; NewJob() with no date thus stores
                // NULL.
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
                conn.Open();
                var table = new DataTable();
                // Load reads the first result set, so an insert with returning yields the row it
                // returns, from which Scalar takes the first cell.
                table.Load(cmd.ExecuteReader());
                return table;
            }
        }

        object Scalar(string sql, params object[] values) => Query(sql, values).Rows[0][0];

        /// <summary>
        /// jobtypid 1 equals Common.JobType.SubmitJob, so LoadJobs with SubmitJob sees these jobs.
        /// </summary>
        int NewJob(DateTime? nextStart = null) =>
            (int)Scalar("insert into job (programmid, jobtypid, jobname, nextstartdate) values (@p0, 1, 'Job', @p1) returning jobid",
                        programmId, nextStart);

        /// <summary>
        /// Title and message hold ##PROG_NAME##, which the assertions expect replaced by Prog plus
        /// the program id. The target goes into both notiparamvalue and email, and the type decides
        /// the channel: 1 mail, 2 file, 7 unknown in these tests.
        /// </summary>
        void NewNotification(int type, string target) =>
            Query("insert into benachrichtigung (programmid, titel, meldung, ismitfehlertext, benachrichtigungtypid, notiparamvalue, email) " +
                  "values (@p0, 'Fehler in ##PROG_NAME##', '##PROG_NAME## ist abgebrochen.', true, @p1, @p2, @p2)", programmId, type, target);

        int Counter(int jobId) => (int)Scalar("select notificationcounter from job where jobid = @p0", jobId);

        DataSet Notifications()
        {
            var ds = new DataSet();
            Job.GetNotifications(common, programmId, ref ds);
            return ds;
        }

        [Fact]
        public void A_file_notification_is_appended_with_the_error_text_and_raises_the_counter()
        {
            int jobId = NewJob();
            string file = Path.Combine(Path.GetTempPath(), "notification-" + programmId + ".txt");
            NewNotification(2, file);

            Job.SendNotification(common, programmId, Notifications(), "Disk voll", jobId, Common.Common.JobType.SubmitJob);

            string text = File.ReadAllText(file);
            Assert.Contains("Betreff: Fehler in Prog" + programmId, text);
            Assert.Contains("Meldung: Prog" + programmId + " ist abgebrochen." + Environment.NewLine + Environment.NewLine + "Fehlermeldung:" + Environment.NewLine + "Disk voll", text);
            Assert.Equal(1, Counter(jobId));
            File.Delete(file);
        }

        [Fact]
        public void A_mail_notification_reaches_the_smtp_server()
        {
            int jobId = NewJob();
            NewNotification(1, "betrieb@localhost");
            // The listener starts before SendNotification, so the client's connection is not
            // refused, and ReceiveMail runs on another thread because sending waits for the
            // server's replies.
            var listener = new TcpListener(IPAddress.Loopback, 2526);
            listener.Start();
            Task<string> received = Task.Run(() => ReceiveMail(listener));

            Job.SendNotification(common, programmId, Notifications(), "Disk voll", jobId, Common.Common.JobType.SubmitJob);

            // received completes only after QUIT, so this waits up to 10 seconds for the whole
            // dialogue.
            Assert.True(received.Wait(10000));
            listener.Stop();
            Assert.Contains("RCPT TO:<betrieb@localhost>", received.Result);
            Assert.Contains("Subject: Fehler in Prog" + programmId, received.Result);
            Assert.Equal(1, Counter(jobId));
        }

        /// <summary>The SMTP dialogue of one mail, as a server on this machine answers it.</summary>
        static string ReceiveMail(TcpListener listener)
        {
            using (var client = listener.AcceptTcpClient())
            using (var reader = new StreamReader(client.GetStream(), Encoding.ASCII))
            using (var writer = new StreamWriter(client.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" })
            {
                var all = new StringBuilder();
                // The client waits for this 220 greeting before its first command; every later
                // command gets 250 except DATA and QUIT.
                writer.WriteLine("220 localhost");
                for (string line = reader.ReadLine(); line != null; line = reader.ReadLine())
                {
                    all.AppendLine(line);
                    string command = line.ToUpperInvariant();
                    if (command.StartsWith("DATA"))
                    {
                        writer.WriteLine("354 go on");
                        // Message lines up to the lone dot are recorded too, so the Subject header
                        // is in the result.
                        for (line = reader.ReadLine(); line != "."; line = reader.ReadLine()) all.AppendLine(line);
                        writer.WriteLine("250 queued");
                    }
                    else if (command.StartsWith("QUIT")) { writer.WriteLine("221 bye"); break; }
                    else writer.WriteLine("250 ok");
                }
                return all.ToString();
            }
        }

        [Fact]
        public void An_unknown_notification_type_stops_with_its_exception_and_keeps_the_counter()
        {
            int jobId = NewJob();
            NewNotification(7, "");

            // Assert.Throws matches the exact type, so a derived exception would fail the test.
            var ex = Assert.Throws<Exception>(() =>
                Job.SendNotification(common, programmId, Notifications(), "", jobId, Common.Common.JobType.SubmitJob));
            Assert.Equal("Der Benachrichtigungs-Typ 7 ist unbekannt", ex.Message);
            Assert.Equal(0, Counter(jobId));
        }

        [Fact]
        public void LoadJobs_and_GetStartParameter_read_the_jobs_and_their_parameter()
        {
            int jobId = NewJob();
            Query("insert into startparameter (jobid, startparametertypid, parametervalue) values (@p0, 1, '/daten/ein')", jobId);
            var jobs = new DataSet();
            Job.LoadJobs(common, Common.Common.JobType.SubmitJob, jobs);
            // Starting from "none" shows that GetStartParameter overwrote the ref argument.
            string parameter = "none";
            Job.GetStartParameter(common.DSN, jobId, Common.Common.StartParameterType.Parameter, ref parameter);

            Assert.Contains(jobs.Tables[0].Rows.Cast<DataRow>(), r => (int)r["jobid"] == jobId && (int)r["programmid"] == programmId);
            Assert.Equal("/daten/ein", parameter);
        }

        [Fact]
        public void CheckIsRunning_follows_SetIsRunning()
        {
            Job.SetIsRunning(common.DSN, programmId, true);
            Assert.Equal(true, Job.CheckIsRunning(common.DSN, programmId));
            Job.SetIsRunning(common.DSN, programmId, false);
            Assert.Equal(false, Job.CheckIsRunning(common.DSN, programmId));
        }

        [Fact]
        public void SetNextExecDateTime_moves_the_next_start_and_sets_the_calculated_flag()
        {
            // Example: next start three days ago; afterwards it must lie between 1439 and 1441
            // minutes from now, about one day ahead of the present time rather than one day after
            // the old date.
            int jobId = NewJob(DateTime.Now.AddDays(-3));
            Job.SetNextExecDateTime(common.DSN, jobId);

            DataRow job = Query("select nextstartdate, nextstartdatecalculated from job where jobid = @p0", jobId).Rows[0];
            Assert.InRange((DateTime)job[0], DateTime.Now.AddMinutes(1439), DateTime.Now.AddMinutes(1441));
            Assert.True((bool)job[1]);
        }

        [Fact]
        public void GetFailedStartJobs_returns_the_jobs_overdue_by_more_than_MaximalStartDuration()
        {
            // Example: with MaximalStartDuration 30 the first job was due 35 minutes ago and is
            // reported, the second 25 minutes ago and is not.
            int overdue = NewJob(DateTime.Now.AddMinutes(-(common.MaximalStartDuration + 5)));
            NewJob(DateTime.Now.AddMinutes(-(common.MaximalStartDuration - 5)));
            var failed = new DataSet();
            Job.GetFailedStartJobs(common, programmId, ref failed);

            Assert.Equal(new[] { overdue }, failed.Tables[0].Rows.Cast<DataRow>().Select(r => (int)r["jobid"]));
        }

        [Fact]
        public void GetFailedExecJobs_returns_the_jobs_whose_last_run_failed()
        {
            int failedJob = NewJob();
            Job.SetJobLastRun(common.DSN, failedJob, Common.Common.LastRun.Failed);
            Job.SetJobLastRun(common.DSN, NewJob(), Common.Common.LastRun.Ok);
            var failed = new DataSet();
            Job.GetFailedExecJobs(common, programmId, ref failed);

            Assert.Equal(new[] { failedJob }, failed.Tables[0].Rows.Cast<DataRow>().Select(r => (int)r["jobid"]));
        }
    }
}
