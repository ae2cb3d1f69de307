/*
 * Runs a fingerprint demo against a database file next to the executable: it registers a user
 * built from one bitmap and searches for a second user built from another. It then adds the first
 * user's image to that second user and searches with that fingerprint alone. Run writes each
 * result to the shared Output writer. Main catches IEngineException, writes its message and number
 * there, and flushes in finally.
 */
using System;
using System.Reflection;
using System.IO;
using Innovatrics.IEngine;


namespace sample1
{
    class Sample1
    {
        /// <summary>
        /// Folder of the running assembly with a trailing backslash, so file names can be appended
        /// directly.
        /// </summary>
        private static string SampleFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + @"\";
        /// <summary>
        /// Buffered writer that is never closed; Main's Flush, in a finally block, puts the text on
        /// disk on every exit path.
        /// </summary>
        private static TextWriter Output = new StreamWriter(SampleFolder + "sample_result.txt");


        private IDKit idkit;
        private User  user1;
        private User  user2;


        public void Run()
        {
            // Connect must follow getting the instance, because the register and find calls below
            // use this connection.
            idkit = IDKit.GetInstance();
            
            idkit.Connect(SampleFolder + "sample.db");

            Output.WriteLine("Creating first user... ");
            user1 = new User();
            user1.Add(new Fingerprint(new System.Drawing.Bitmap(SampleFolder + "user1_fp1.bmp")));
            Output.Write("Registering the user... ");
            int userId = idkit.RegisterUser(user1);
            Output.WriteLine("(ID = {0})", userId);

            Output.WriteLine();

            Output.WriteLine("Creating second user... ");
            user2 = new User();
            user2.Add(new Fingerprint(new System.Drawing.Bitmap(SampleFolder + "user2_fp1.bmp")));
            Output.Write("Searching for the user in database... ");
            SearchResult result = idkit.Find(user2);
            if (!result.Best.Valid)
                Output.WriteLine("not registered.");
            else
                Output.WriteLine("(User ID = {0}, Score = {1})", result.Best.Id, result.Best.Score);

            Output.WriteLine();
            
            Output.WriteLine("Loading new fingerprint... ");
            // The added fingerprint reuses user1's image, so this search uses an image already
            // registered under userId.
            user2.Add(new Fingerprint(new System.Drawing.Bitmap(SampleFolder + "user1_fp1.bmp")));
            Output.Write("Searching for the fingerprint in database... ");
            // Index 1 is the fingerprint just added; index 0 is user2's own image, searched
            // earlier.
            result = idkit.Find(user2.Fingerprints[1]);
            if (!result.Best.Valid)
                Output.WriteLine("not found.");
            else
                Output.WriteLine("(User ID = {0}, Score = {1}, Best Index = {2})", result.Best.Id, result.Best.Score, result.Best.Index);
        }


        static void Main(string[] args)
        {
            Sample1 demo = new Sample1();

            try
            {
                demo.Run();
            }
            catch (IEngineException ex)
            {
                Output.WriteLine("{0}. (Error Code {1})", ex.Message, ex.Number);
            }
            finally
            {
                Output.Flush();
            }
        }
    }
}
