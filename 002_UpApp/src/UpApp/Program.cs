/*
 * Finishes an update of another tool in this program's own folder: it deletes each file there that
 * a file in the Temp subfolder will replace, moves the Temp files in, then restarts the tool named
 * by the first argument with the same arguments. Each delete and move goes through a retry helper
 * that, after repeated failures, ends the process quietly when an argument is "start" and
 * otherwise asks the user whether to retry. Steps and failures are appended to a timestamped log
 * file in the Logs subfolder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace UpApp
{
    internal static class Program
    {
        /// <summary>
        /// Set once in Main; AddToLog writes to it, so nothing can be logged before it is assigned.
        /// </summary>
        private static string logFile;
        private static string updAppName;
        /// <summary>
        /// Last failure text from DeleteFile or MoveFile, shared by both retry helpers and used in
        /// their log entry and prompt.
        /// </summary>
        private static string errorMsg;
        /// <summary>
        /// True unless some argument is exactly "start", in which case failures are only logged and
        /// never shown; stays false if an error occurs before it is set.
        /// </summary>
        private static bool _isGUI;

        [STAThread]
        public static void Main(string[] args)
        {
            try
            {
                // With no arguments nothing is done and nothing is logged.
                if (args.Length > 0)
                {
                    updAppName = args[0];
                    _isGUI = !args.Contains("start");
                    string appPath = My.MyProject.Application.Info.DirectoryPath;
                    Directory.CreateDirectory(Path.Combine(appPath, "Logs"));
                    // The name fields are not zero-padded, so hour 9, minute 7 and second 3 give
                    // "9-7-3".
                    logFile = Path.Combine(appPath, "Logs", string.Format("UpApp {0}.{1}.{2} {3}-{4}-{5} {6}.log", DateTime.Now.Day, DateTime.Now.Month, DateTime.Now.Year, DateTime.Now.Hour, DateTime.Now.Minute, DateTime.Now.Second, DateTime.Now.Millisecond));
                    
                    AddToLog("Обновление утилиты " + updAppName + ".");

                    // delete existing old files
                    foreach (string filePath in Directory.GetFiles(appPath + "\\Temp"))
                        DeleteFileWithCheck(Path.Combine(appPath, Path.GetFileName(filePath)));

                    // move files from unzipped update package to current Folder

                    foreach (string filePath in Directory.GetFiles(appPath + "\\Temp"))
                        MoveFileWithCheck(filePath, Path.Combine(appPath, Path.GetFileName(filePath)));

                    // Reached only when every delete and move succeeded, because the helpers end
                    // the process on an abandoned failure.
                    AddToLog("Обновление выполнено.");
                    // Every original argument is passed on, including the tool name itself and
                    // "start"; one with a space is quoted (its trailing backslashes doubled) so it
                    // stays one argument.
                    Process.Start(appPath + "\\" + updAppName + ".exe", string.Join(" ", args.Select(a => a.Contains(" ") ? "\"" + Regex.Replace(a, @"(\\+)$", "$1$1") + "\"" : a)));
                }
            }
            catch (Exception ex)
            {
                // A logging failure is swallowed here, for example when the error came before
                // logFile was set.
                try
                {
                    AddToLog(ex.ToString());
                }
                catch (Exception)
                {
                }

                if (_isGUI)
                    Interaction.MsgBox(ex.ToString(), MsgBoxStyle.Critical, "Не удалось завершить обновление " + updAppName);
            }
        }

        private static void AddToLog(string str)
        {
            str = Conversions.ToString(DateTime.Now) + " - " + str;
            using (var sw = new StreamWriter(logFile, true, Encoding.UTF8))
                sw.WriteLine(str);
        }

        private static void DeleteFileWithCheck(string path)
        {
            // One try, then another after each 100 ms pause while the incremented count is at most
            // 50: 51 tries, about 5 seconds, before giving up.
            byte attempt = 0;
            do
            {
                errorMsg = DeleteFile(path);
                if (string.IsNullOrWhiteSpace(errorMsg))
                    return;
                Thread.Sleep(100);
                attempt++;
            }
            while (attempt <= 50);

            AddToLog(errorMsg);
            // In "start" mode the process ends here without asking, so the prompt below is reached
            // only in GUI mode.
            if (!_isGUI)
                ProjectData.EndApp();
            // Yes starts a whole new round of 51 tries by recursion; No ends the process.
            if (Interaction.MsgBox("Не удаётся завершить обновление программы " + updAppName + " по следующей причине:" + Environment.NewLine + Environment.NewLine + errorMsg + Environment.NewLine + Environment.NewLine + "Нажмите \"Да\", чтобы попытаться еще раз или \"Нет\", чтобы прервать обновление.", MsgBoxStyle.YesNo, "") == MsgBoxResult.Yes)
                DeleteFileWithCheck(path);
            else
            {
                Interaction.MsgBox("Обновление прервано.", MsgBoxStyle.Critical, updAppName);
                ProjectData.EndApp();
            }
        }

        private static string DeleteFile(string path)
        {
            try
            {
                // File.Delete does not throw for a missing file, so a Temp file with no
                // counterpart in the folder passes at once.
                File.Delete(path);
                return "";
            }
            catch (Exception ex)
            {
                // An empty string means success; the callers test for null or whitespace.
                return ex.Message;
            }
        }

        private static void MoveFileWithCheck(string source, string dest)
        {
            // Same retry scheme as DeleteFileWithCheck: 51 tries 100 ms apart, then end or prompt.
            byte attempt = 0;
            do
            {
                errorMsg = MoveFile(source, dest);
                if (string.IsNullOrWhiteSpace(errorMsg))
                    return;
                Thread.Sleep(100);
                attempt++;
            }
            while (attempt <= 50);

            AddToLog(errorMsg);
            if (!_isGUI)
                ProjectData.EndApp();
            if (Interaction.MsgBox("Не удаётся завершить обновление программы " + updAppName + " по следующей причине:" + Environment.NewLine + Environment.NewLine + errorMsg + Environment.NewLine + Environment.NewLine + "Нажмите \"Да\", чтобы попытаться еще раз или \"Нет\", чтобы прервать обновление.", MsgBoxStyle.YesNo, "") == MsgBoxResult.Yes)
                MoveFileWithCheck(source, dest);
            else
            {
                Interaction.MsgBox("Обновление прервано.", MsgBoxStyle.Critical, updAppName);
                ProjectData.EndApp();
            }
        }

        private static string MoveFile(string source, string dest)
        {
            try
            {
                // File.Move fails when dest already exists, which is why Main deletes every target
                // before any move.
                File.Move(source, dest);
                return "";
            }
            catch (Exception ex)
            {
                // The target path is appended so the log and prompt show which file failed.
                return ex.Message + Environment.NewLine + dest;
            }
        }
    }
}
