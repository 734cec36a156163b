/*
 * Writes the process id into pid.txt under baseDirectory, replacing any existing content; any
 * failure is printed to the console and swallowed.
 */
namespace AutomationCore.Infrastructure.Services;
public class FileService
{
    public void WriteProcessIdToFile(string processId, string baseDirectory)
    {
        try
        {

            string fileName = System.IO.Path.Combine(baseDirectory, "pid.txt");

            File.WriteAllText(fileName, processId);
            Console.WriteLine(fileName + " created");
        }
        catch (Exception ex)
        {
            Console.WriteLine(ex.ToString());
        }
    }
}
