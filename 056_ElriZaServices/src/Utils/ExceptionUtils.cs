/*
 * Two independent helpers for exceptions: one stamps an exception's Data dictionary with the time,
 * machine name, OS version and a memory summary, and the other turns an exception into a readable
 * message, numbering the leaf messages of an AggregateException.
 */
using System.Linq;
using System;
using Microsoft.VisualBasic.Devices;
using System.Management;
namespace ElriZa.Services.Utils
{
    public static class ExceptionUtils
    {
        public static void AddAdditionalInfo(Exception exception)
        {
            // Each key is checked before Add because Add throws on a duplicate key, so a second
            // call keeps the first values.
            if (!exception.Data.Contains("Date"))
                exception.Data.Add("Date", DateTime.Now);

            if (!exception.Data.Contains("Machine"))
                exception.Data.Add("Machine", Environment.MachineName);

            if (!exception.Data.Contains("OS"))
                exception.Data.Add("OS", Environment.OSVersion.ToString());

            if (!exception.Data.Contains("Memory"))
            {
                ComputerInfo info = new ComputerInfo();
                var available = ByteSizeUtil.ToSize((long)info.AvailablePhysicalMemory, ByteSizeUtil.SizeUnits.GB);
                var total = ByteSizeUtil.ToSize((long)info.TotalPhysicalMemory, ByteSizeUtil.SizeUnits.GB);
                exception.Data.Add("Memory", $"{available} GB available of {total} GB");
            }
        }

        public static string ParseExceptionMessage(Exception ex)
        {
            string message;

            // Exact type comparison means subclasses of AggregateException take the plain Message
            // branch.
            if (ex.GetType() == typeof(AggregateException))
            {
                // Flatten merges nested aggregates, so three leaves give the header then lines "1.
                // …", "2. …", "3. …".
                var ag = (ex as AggregateException).Flatten();
                if (ag.InnerExceptions.Count > 1)
                {
                    message = "The following errors occured:";
                    for (int i = 0; i < ag.InnerExceptions.Count; i++)
                    {
                        message += $"\n{i + 1}. {ag.InnerExceptions[i].Message}";
                    }
                }
                else
                {
                    // First() throws if there are no inner exceptions.
                    message = ag.InnerExceptions.First().Message;
                }
            }
            else
            {
                message = ex.Message;
            }

            return message;
        }
    }
}
