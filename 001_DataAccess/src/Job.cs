/*
 * Static helpers for job scheduling: most methods open a SqlConnection from a connection string,
 * run one stored procedure, close the connection, and rethrow any failure after closing an open
 * connection. Read methods either fill a DataSet that the caller supplies or hand back one value.
 * Write methods update a job's next start date, notification counter, last run type and running
 * flag. SendNotification works through notification rows, delivering each by file or e-mail, then
 * logs once and updates the counter through SetNotificationCounter. Apart from the database, no
 * state is shared between calls.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Common;

namespace DataAccess
{
    /// <summary>
    /// Every member is static, so the parameterless constructor creates an object with no state of
    /// its own.
    /// </summary>
    public class Job
    {
        public Job()
        {
        }

        /// <summary>
        /// Reads only ds.Tables[0] and expects the columns Titel, ProgrammName, Meldung,
        /// IsMitFehlerText, BenachrichtigungTypId, NotiParamValue and eMail. If ds has no tables,
        /// nothing is sent, logged or counted. If the table has zero rows, nothing is sent, but the
        /// log entry and the counter update still happen.
        /// </summary>
        public static void SendNotification(Common.Common common, int programmId, DataSet ds, string errorMessage,
                                            int jobId, Common.Common.JobType jobType)
        {
            // Declared outside the loop so the log entry after the loop can use it; that entry
            // therefore holds only the last row's message, or an empty message when there were no
            // rows.
            string meldung = "";
            try
            {
                if (ds.Tables.Count > 0)
                {
                    foreach (DataRow row in ds.Tables[0].Rows)
                    {
                        string receiver;
                        // Only the ##PROG_NAME## placeholder is replaced in the title; no other
                        // placeholder is handled.
                        string subject = row["Titel"].ToString().Replace("##PROG_NAME##",
                                                                         row["ProgrammName"].ToString());
                        meldung = row["Meldung"].ToString();
                        // For example, Meldung "Job failed" with errorMessage "Timeout" becomes
                        // "Job failed", a blank line, "Fehlermeldung:", and "Timeout" on the next
                        // line.
                        if (Convert.ToBoolean(row["IsMitFehlerText"]) == true)
                        {
                            meldung = meldung + Environment.NewLine + Environment.NewLine + "Fehlermeldung:"
                                      + Environment.NewLine + errorMessage;
                        }
                        // The replacement runs after the error text is appended, so a
                        // ##PROG_NAME## inside errorMessage is also replaced.
                        meldung = meldung.Replace("##PROG_NAME##", row["ProgrammName"].ToString());
                        meldung = meldung + Environment.NewLine + Environment.NewLine;
                        // Type 2 writes to the file path held in NotiParamValue, and type 1 mails
                        // the address in eMail.
                        switch (Convert.ToInt32(row["BenachrichtigungTypId"]))
                        {
                            case 2:
                                //Send to File
                                SendToFile(row["NotiParamValue"].ToString(), subject, meldung);
                                break;
                            case 1:
                                //Send E-Mail
                                receiver = row["eMail"].ToString();
                                common.SendMail(receiver, subject, meldung);
                                break;
                            // An unknown type ends the loop with an exception. Rows handled before
                            // it stay delivered, while the log entry and the counter update are
                            // skipped.
                            default:
                                throw new Exception("Der Benachrichtigungs-Typ " + row["BenachrichtigungTypId"]
                                                    + " ist unbekannt");
                        }
                    }
                    // Runs once per call, not once per row, and uses the general "G" date and time
                    // format of the current culture.
                    common.Log("EDKB10",
                                   "Sending Notification (ProgrammId: " + programmId + ", JobId: " + jobId +
                                   ", Message: " + meldung + ") on " +
                                   DateTime.Now.ToString("G"),
                                   System.Diagnostics.EventLogEntryType.Information);
                    // False is passed as resetCounter, so this call does not ask the procedure to
                    // reset the counter for the job and job type.
                    SetNotificationCounter(common.DSN, jobId, jobType, false);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Appends one block of four lines to the file; FileMode.Append creates the file when it
        /// does not exist.
        /// </summary>
        public static void SendToFile(string filePath, string subject, string message)
        {
            try
            {
                using (System.IO.FileStream fs = new System.IO.FileStream(filePath, System.IO.FileMode.Append,
                                                                          System.IO.FileAccess.Write))
                using (System.IO.StreamWriter sw = new System.IO.StreamWriter(fs))
                {
                    // FileMode.Append already opens the stream at its end, so this seek leaves the
                    // position there.
                    sw.BaseStream.Seek(0, System.IO.SeekOrigin.End);
                    sw.WriteLine("Datum:   " + DateTime.Now);
                    sw.WriteLine("Betreff: " + subject);
                    sw.WriteLine("Meldung: " + message);
                    sw.WriteLine("-------------------------------------------");
                    // Closing the writer flushes the buffered text and closes the file stream; on an
                    // exception the using blocks close the file as well.
                    sw.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Runs SetNextStartDate and then SetNextStartDateCalculated with resetFlag false, on
        /// separate connections. If the second call fails, the first procedure's change stays in
        /// place.
        /// </summary>
        public static void SetNextExecDateTime(string dsn, int jobId)
        {
            SqlConnection conn = new SqlConnection(dsn);
            try
            {
                SqlCommand comm = new SqlCommand();
                conn.Open();
                comm.CommandType = CommandType.StoredProcedure;
                comm.Connection = conn;
                comm.CommandText = "SetNextStartDate";
                comm.Parameters.Add(new SqlParameter("@JobId", jobId));
                comm.ExecuteNonQuery();
                // Closed before the second call, which opens its own connection. If that call
                // throws, the state check below finds this connection already closed.
                conn.Close();
                SetNextStartDateCalculated(dsn, jobId, false);
            }
            catch (Exception ex)
            {
                // The connection may still be closed if Open itself failed, so Close is only
                // called when it is open.
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
                throw ex;
            }
        }

        public static void SetNextStartDateCalculated(string dsn, int jobId, bool resetFlag)
        {
            SqlConnection conn = new SqlConnection(dsn);
            try
            {
                SqlCommand comm = new SqlCommand();
                conn.Open();
                comm.CommandType = CommandType.StoredProcedure;
                comm.Connection = conn;
                comm.CommandText = "SetNextStartDateCalculated";
                comm.Parameters.Add(new SqlParameter("@JobId", jobId));
                comm.Parameters.Add(new SqlParameter("@ResetFlag", resetFlag));
                comm.ExecuteNonQuery();
                conn.Close();
            }
            catch (Exception ex)
            {
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
                throw ex;
            }
        }

        /// <summary>
        /// The JobType enum is sent as its integer value, so the procedure receives the enum's
        /// numeric code.
        /// </summary>
        public static void SetNotificationCounter(string dsn, int jobId, Common.Common.JobType jobTypId, bool resetCounter)
        {
            SqlConnection conn = new SqlConnection(dsn);
            try
            {
                SqlCommand comm = new SqlCommand();
                conn.Open();
                comm.CommandType = CommandType.StoredProcedure;
                comm.Connection = conn;
                comm.CommandText = "SetNotificationCounter";
                comm.Parameters.Add(new SqlParameter("@JobId", jobId));
                comm.Parameters.Add(new SqlParameter("@JobTypId", (int)jobTypId));
                comm.Parameters.Add(new SqlParameter("@Reset", resetCounter));
                comm.ExecuteNonQuery();
                conn.Close();
            }
            catch (Exception ex)
            {
                if (conn.State == ConnectionState.Open)
                {                    
                    conn.Close();
                }
                throw ex;
            }
        }

        /// <summary>
        /// Fill adds the result tables to the caller's DataSet, which must not be null; ref is not
        /// needed for this, because the object itself is changed.
        /// </summary>
        public static void GetNotifications(Common.Common common, int programmId, ref DataSet notifications)
        {
            SqlConnection conn = new SqlConnection(common.DSN);
            try
            {
                SqlCommand comm;
                SqlDataAdapter da;
                comm = new SqlCommand();
                da = new SqlDataAdapter();
                conn.Open();
                comm.CommandType = CommandType.StoredProcedure;
                comm.Connection = conn;
                comm.CommandText = "GetNotifications";
                comm.Parameters.Add(new SqlParameter("@ProgrammId", programmId));
                // Fill leaves an already open connection open, which is why the explicit Close
                // follows.
                da.SelectCommand = comm;
                // The result goes into the caller's DataSet.
                da.Fill(notifications);
                conn.Close();
            }
            catch (Exception ex)
            {
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
                throw ex;
            }
        }

        /// <summary>
        /// Works like GetNotifications but runs GetFailedExecutionJobs, filling failedExecjobs for
        /// the given program.
        /// </summary>
        public static void GetFailedExecJobs(Common.Common common, int programmId, ref DataSet failedExecjobs)
        {
            SqlConnection conn = new SqlConnection(common.DSN);
            try
            {
                SqlCommand comm;
                SqlDataAdapter da;
                comm = new SqlCommand();
                da = new SqlDataAdapter();
                conn.Open();
                comm.CommandType = CommandType.StoredProcedure;
                comm.Connection = conn;
                comm.CommandText = "GetFailedExecutionJobs";
                comm.Parameters.Add(new SqlParameter("@ProgrammId", programmId));
                da.SelectCommand = comm;
                // The result goes into the caller's DataSet.
                da.Fill(failedExecjobs);
                conn.Close();
            }
            catch (Exception ex)
            {
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
                throw ex;
            }
        }

        /// <summary>
        /// Like GetFailedExecJobs, but also passes common.MaximalStartDuration, so the procedure
        /// can judge which starts have taken too long.
        /// </summary>
        public static void GetFailedStartJobs(Common.Common common, int programmId, ref DataSet failedStartjobs)
        {
            var conn = new SqlConnection(common.DSN);
            try
            {
                var comm = new SqlCommand();
                var da = new SqlDataAdapter();
                conn.Open();
                comm.CommandType = CommandType.StoredProcedure;
                comm.Connection = conn;
                comm.CommandText = "GetFailedStartJobs";
                comm.Parameters.Add(new SqlParameter("@ProgrammId", programmId));
                comm.Parameters.Add(new SqlParameter("@MaxStartDuration", common.MaximalStartDuration));
                da.SelectCommand = comm;
                da.Fill(failedStartjobs);
                conn.Close();
            }
            catch (Exception ex)
            {
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
                throw ex;
            }
        }

        /// <summary>
        /// The LastRun enum is stored as its integer value. The bare throw keeps the original stack
        /// trace, unlike the throw ex used elsewhere.
        /// </summary>
        public static void SetJobLastRun(string dsn, int jobId, Common.Common.LastRun jobLastRun)
        {
            SqlConnection conn = new SqlConnection(dsn);
            try
            {
                SqlCommand comm = new SqlCommand();
                conn.Open();
                comm.CommandType = CommandType.StoredProcedure;
                comm.Connection = conn;
                comm.CommandText = "SetJobLastRun";
                comm.Parameters.Add(new SqlParameter("@JobId", jobId));
                comm.Parameters.Add(new SqlParameter("@LastRunType", (int)jobLastRun));
                comm.ExecuteNonQuery();
                conn.Close();
            }
            catch (Exception ex)
            {
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
                throw;
            }
        }

        public static void SetIsRunning(string dsn, int programmId, bool isRunning)
        {
            SqlConnection conn = new SqlConnection(dsn);
            try
            {
                SqlCommand comm = new SqlCommand();
                conn.Open();
                comm.CommandType = CommandType.StoredProcedure;
                comm.Connection = conn;
                comm.CommandText = "SetJobIsRunning";
                comm.Parameters.Add(new SqlParameter("@ProgrammId", programmId));
                comm.Parameters.Add(new SqlParameter("@IsRunning", isRunning));
                comm.ExecuteNonQuery();
                conn.Close();
            }
            catch (Exception ex)
            {
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
                throw;
            }
        }

        public static object CheckIsRunning(string dsn, int programmId)
        {
            object parameter;
            SqlConnection conn = new SqlConnection(dsn);
            try
            {
                SqlCommand comm = new SqlCommand();
                conn.Open();
                comm.CommandType = CommandType.StoredProcedure;
                comm.Connection = conn;
                comm.CommandText = "CheckIsRunning";
                comm.Parameters.Add(new SqlParameter("@ProgrammId", programmId));
                SqlParameter isRunning = comm.Parameters.Add("@IsRunning", SqlDbType.Bit);
                isRunning.Direction = ParameterDirection.Output;
                comm.ExecuteNonQuery();
                conn.Close();
                // Output parameter values stay readable after the connection is closed, because
                // ExecuteNonQuery has already completed.
                parameter = isRunning.Value;
            }
            catch (Exception ex)
            {
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
                throw;
            }
            return parameter;
        }

        /// <summary>
        /// Writes the first column of the first result row into parameterValue as a string. With no
        /// table or no rows, the caller's previous value is left untouched.
        /// </summary>
        public static void GetStartParameter(string dsn, int jobId, Common.Common.StartParameterType startParameterType,
                                             ref string parameterValue)
        {
            SqlConnection conn = new SqlConnection(dsn);
            try
            {
                SqlCommand comm = new SqlCommand();
                SqlDataAdapter da = new SqlDataAdapter();
                DataSet ds = new DataSet();
                conn.Open();
                comm.CommandType = CommandType.StoredProcedure;
                comm.Connection = conn;
                comm.CommandText = "GetStartParameter";
                comm.Parameters.Add(new SqlParameter("@JobId", jobId));
                comm.Parameters.Add(new SqlParameter("@StartParameterTypId", (int)startParameterType));
                da.SelectCommand = comm;
                da.Fill(ds);
                conn.Close();
                // Both checks are needed because the procedure may return no result set at all, or
                // a result set with zero rows.
                if (ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
                {
                    parameterValue = ds.Tables[0].Rows[0][0].ToString();
                }
            }
            catch (Exception ex)
            {
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
                throw ex;
            }
        }

        /// <summary>
        /// Fills the caller's DataSet with the jobs of the given type; ds is not passed by ref, so
        /// it must already exist. Calling Fill again on the same DataSet can add rows to tables
        /// that are already there.
        /// </summary>
        public static void LoadJobs(Common.Common common, Common.Common.JobType jobType, DataSet ds)
        {
            SqlConnection conn = new SqlConnection(common.DSN);
            try
            {
                SqlCommand comm;
                SqlDataAdapter da;
                comm = new SqlCommand();
                da = new SqlDataAdapter();
                conn.Open();
                comm.CommandType = CommandType.StoredProcedure;
                comm.Connection = conn;
                comm.CommandText = "GetJobs";
                comm.Parameters.Add(new SqlParameter("@JobTypId", (int)jobType));
                da.SelectCommand = comm;
                da.Fill(ds);
                conn.Close();
            }
            catch (Exception ex)
            {
                if (conn.State == ConnectionState.Open)
                {
                    conn.Close();
                }
                throw ex;
            }
        }
    }
}
