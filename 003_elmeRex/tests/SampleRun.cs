using System;
using System.IO;
using Xunit;

// The samples work on directory.ldif in the current directory, which the whole process shares.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace elmeRex.Tests
{
   /// <summary>
   /// A temporary working directory holding a copy of the shipped directory, where each test runs
   /// the program as `elmeRex sample ADsPath` does and reads what it prints.
   /// </summary>
   public class SampleRun : IDisposable
   {
      public const string Domain = "DC=fabrikam,DC=com";
      public const string Jordan = "LDAP://CN=Jordan Example,OU=tech," + Domain;
      private readonly string previous = Environment.CurrentDirectory;
      private readonly string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

      public SampleRun()
      {
         Directory.CreateDirectory(folder);
         File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "directory.ldif"), Path.Combine(folder, "directory.ldif"));
         Environment.CurrentDirectory = folder;
      }

      public string Ldif
      {
         get { return File.ReadAllText("directory.ldif"); }
         set { File.WriteAllText("directory.ldif", value); }
      }

      // What the last run printed, kept also when the sample threw.
      public string Output { get; private set; }

      public string Run(params string[] args)
      {
         var output = new StringWriter();
         TextWriter console = Console.Out;
         Console.SetOut(output);
         try { Program.Main(args); }
         finally
         {
            Console.SetOut(console);
            Output = output.ToString();
         }
         return Output;
      }

      // The printed lines that hold text.
      public static string[] Lines(string output)
      {
         return output.Replace("\r", "").Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
      }

      public void Dispose()
      {
         Environment.CurrentDirectory = previous;
         Directory.Delete(folder, true);
      }
   }
}
