#region Using

using System;

using System.IO;

using Custom.GarraTo.Enums;

using Custom.GarraTo.ProtocolCommands;

#endregion



namespace Custom.GarraTo.Log

{

    public static class AppLog

    {

        #region Public Members



        /// <summary>

        /// Represents the minimum level of logging

        /// At None (default value) no information is logged

        /// At Medium essential information is logged;

        /// </summary>

        public static LogLevelEnum LogLevel

        {

            get { return mLogLevel; }

            set { mLogLevel = value; }

        }



        /// <summary>

        /// Sets path for log file

        /// </summary>

        public static string LogPath

        {

            get { return mLogPath; }

            set { mLogPath = value; }

        }



        #endregion



        #region Constructors

        static AppLog()

        {

            LogLevel = LogLevelEnum.None;

            // The default log folder is a GarraTo_Log subfolder of the user's Personal (documents)
            // folder, ending with a backslash.
            LogPath = Environment.GetFolderPath(

                Environment.SpecialFolder.Personal) + @"\GarraTo_Log\";

        }

        #endregion



        #region Private Members        



        private static LogLevelEnum mLogLevel;



        private static string mLogPath;



        #endregion



        #region Public Methods



        /// <summary>

        /// Logs a message in file and prints date and time

        /// along with the message

        /// </summary>

        /// <param name="message">Massage to be logged</param>

        public static void LogMessageOnFile(string message)

        {

            DirectoryInfo log = new DirectoryInfo(LogPath);

            // Each line reads "Ce: " plus a dd.MM.yy stamp, a space, the message and CRLF, so
            // entries appended to the file stay one per line.
            message = @"Ce: " + DateTime.Now.ToString(@"dd.MM.yy") + @" " + message + "\r\n";

            // At LogLevelEnum.None nothing is written and the folder is never created.
            if (LogLevel != LogLevelEnum.None)

            {

                // Every exception is swallowed, so a failed log write never reaches the caller and
                // the message is dropped.
                try

                {

                    // The folder is created on first use, so changing LogPath needs no setup.
                    if (!Directory.Exists(LogPath))

                    {

                        log.Create();

                    }

                    // Append mode adds to an existing file and creates it if absent.
                    StreamWriter sw = new StreamWriter(LogPath + @"\ProtocolCommand_log.txt", true);

                    sw.Write(message);

                    sw.Close();

                }

                catch (IOException)

                {

                }

                catch (Exception)

                {

                }

            }

        }

        

        /// <summary>

        /// Logs a message in file and prints date and time

        /// along with the message from exception

        /// </summary>

        /// <param name="exc">Exception exc</param>

        public static void LogMessageOnFile(Exception exc)

        {

            // The exception text includes its type, message and stack trace; exc must not be null,
            // as ToString is called here outside any try.
            LogMessageOnFile(@"Exception: " + exc.ToString());

        }
        #endregion
    }
}
