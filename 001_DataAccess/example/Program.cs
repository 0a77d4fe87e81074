/*
 * Takes a program id from the first argument and walks that program through one run with the Job
 * methods. It marks the program running, sets every SubmitJob of that program to last run Ok and
 * moves its next start, and prints the counts of failed starts and failed runs. It then sends the
 * program's notifications and clears the running flag.
 */
using System;
using System.Data;
using DataAccess;

/// <summary>
/// Example of the DataAccess library: for the program id given as argument, runs its jobs' book
/// keeping in the BMS database and sends the program's notifications.
/// </summary>
static class Program
{
    static void Main(string[] args)
    {
        int programmId = int.Parse(args[0]);
        var common = new Common.Common();
        Job.SetIsRunning(common.DSN, programmId, true);
        Console.WriteLine("Running: " + Job.CheckIsRunning(common.DSN, programmId));

        var jobs = new DataSet();
        Job.LoadJobs(common, Common.Common.JobType.SubmitJob, jobs);
        // Ends as the id of the last matching job, or 0 if none matched, and is the job passed to
        // SendNotification.
        int lastJobId = 0;
        foreach (DataRow job in jobs.Tables[0].Rows)
        {
            if ((int)job["programmid"] != programmId) continue;
            lastJobId = (int)job["jobid"];
            string parameter = "";
            Job.GetStartParameter(common.DSN, lastJobId, Common.Common.StartParameterType.Parameter, ref parameter);
            Console.WriteLine("Job " + lastJobId + " " + job["jobname"] + ", start parameter: " + parameter);
            Job.SetJobLastRun(common.DSN, lastJobId, Common.Common.LastRun.Ok);
            Job.SetNextExecDateTime(common.DSN, lastJobId);
        }

        var failedStart = new DataSet();
        Job.GetFailedStartJobs(common, programmId, ref failedStart);
        var failedExec = new DataSet();
        Job.GetFailedExecJobs(common, programmId, ref failedExec);
        Console.WriteLine("Failed starts: " + failedStart.Tables[0].Rows.Count + ", failed runs: " + failedExec.Tables[0].Rows.Count);

        var notifications = new DataSet();
        Job.GetNotifications(common, programmId, ref notifications);
        Job.SendNotification(common, programmId, notifications, "Example run", lastJobId, Common.Common.JobType.SubmitJob);
        Console.WriteLine("Notifications sent: " + notifications.Tables[0].Rows.Count);
        // Not reached when an earlier call throws, which leaves the program marked running.
        Job.SetIsRunning(common.DSN, programmId, false);
    }
}
