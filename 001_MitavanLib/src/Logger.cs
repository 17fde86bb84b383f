/*
 * Records messages to per-tool NLog files and reports errors to Sentry, with dialogs that let the
 * user confirm a report and add a comment. The constructor gathers process and library names and
 * versions, builds the NLog configuration, trims the tool's log file and starts the Sentry client,
 * in that order. Error, PartError and Fatal write to NLog first and then send an event. Its scope
 * carries the user, an optional attachment, a trimmed copy of the log, and name and version tags.
 * Each logging method returns early while _logger is null, which is the case when the constructor
 * failed before GetLogger.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using NLog.Config;
using NLog.Targets;
using Sentry;
using Mitavan.Lib.Credentials;
using Mitavan.Lib.UI;

namespace Mitavan.Lib
{
    /// <summary>
    /// One instance serves one named tool: the name picks both the NLog logger and the file target
    /// whose path is used for trimming, the dialog and the attachment. Sentry runs in global mode,
    /// so its client and scope are shared by the whole process.
    /// </summary>
    public class Logger
    {
        /// <summary>
        /// Null until the constructor reaches GetLogger; isNLogInit checks it before any write.
        /// </summary>
        public readonly NLog.Logger _logger;
        /// <summary>
        /// The entry assembly's name and version, sent as the process tags and as the Sentry
        /// release. They stay as the constructor's name and an empty version when there is no entry
        /// assembly.
        /// </summary>
        private string loggerappname;
        private string loggerappver;
        /// <summary>
        /// Name and version of the assembly that called GetAssembly, sent as the logger tags. When
        /// GetAssembly fails, appver may instead come from the install folder name through
        /// getAppVersion.
        /// </summary>
        private string appname;
        private string appver;
        /// <summary>
        /// Refreshed by SetUserInfo before each report. When it is null, events go without a user
        /// and comment feedback is refused with a message box.
        /// </summary>
        public SentryUser _user;
        /// <summary>
        /// True when the entry assembly names were read; the folder-based version is only tried
        /// when this is false.
        /// </summary>
        private bool isAssembly;
        private bool inApp;
        /// <summary>
        /// Selects the NLog target, and so the file, used for the log path, for trimming and in the
        /// error dialog.
        /// </summary>
        private string loggername = "";

        /// <summary>
        /// Names and versions must be set before SentrySdk.Init reads them for the release, and
        /// NLog must be configured before GetLogger and TrimLogFile look up the target. Any failure
        /// is shown in a message box instead of being thrown, so the object can exist with _logger
        /// null.
        /// </summary>
        public Logger(string name, string sentry_dsn, bool isDebug = false)
        {
            try
            {
                loggername = name;
                loggerappname = name;
                loggerappver = "";
                appname = name;
                appver = "";
                isAssembly = GetAssembly();
                if (!isAssembly)
                {
                    inApp = getAppVersion();
                }
                // In debug mode, NLog configuration and logging errors throw instead of being
                // swallowed.
                NLog.LogManager.ThrowConfigExceptions = isDebug;
                NLog.LogManager.ThrowExceptions = isDebug;
                ConfigureLogging();
                _logger = NLog.LogManager.GetLogger(name);
                // Rewrites the log in place so that it keeps at most 10000 lines; for example, a
                // file of 12000 lines loses its oldest 2000.
                TrimLogFile(name, 10000, "");
                SentrySdk.Init(options =>
                {
                    options.Dsn = sentry_dsn;
                    options.AttachStacktrace = true;
                    options.SendDefaultPii = true;
                    options.IsGlobalModeEnabled = true;
                    options.Debug = isDebug;
                    options.Release = loggerappname + "@" + loggerappver;
                });
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString(), "Logger Error - " + LicenseManager.UsageMode.ToString());
            }
        }

        /// <summary>
        /// Replaces the whole NLog configuration, so every Logger in the process shares these
        /// targets and a second call discards any earlier settings.
        /// </summary>
        public static void ConfigureLogging()
        {
            var config = new LoggingConfiguration();
            string layout = "${longdate} | [${processid}] | ${level:uppercase=true} | ${message} ${exception:format=tostring}";

            // Each target and its rule share the logger name, so a logger writes only to its own
            // file, and only at levels from Info through Fatal.
            void AddFileTarget(string loggerName, string filePath)
            {
                var target = new FileTarget(loggerName) { FileName = filePath };
                target.Layout = layout;
                config.AddTarget(loggerName, target);
                config.AddRule(NLog.LogLevel.Info, NLog.LogLevel.Fatal, target, loggerName);
            }

            // Most files go under the user's roaming application data folder; two go under the
            // shared public folder for all users.
            string appDataLogs = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Configura Library Platform\\Logs";
            // Kept as an NLog variable reference, so the folder is filled in when a file name is
            // rendered rather than when the target is built.
            string publicFolder = "${var:public_folder}";
            AddFileTarget("Spec", appDataLogs + "\\Spec.log");
            AddFileTarget("CatalogueReader", appDataLogs + "\\CatalogueReader.log");
            AddFileTarget("CatalogueManager", appDataLogs + "\\CatalogueManager.log");
            AddFileTarget("PartPreview", appDataLogs + "\\PartPreview.log");
            AddFileTarget("Notify", publicFolder + "\\LanleVel\\Logs\\Notify.log");
            AddFileTarget("Warehouse", publicFolder + "\\LanleVel\\Logs\\Warehouse.log");
            AddFileTarget("psPlc", appDataLogs + "\\psPlc.log");
            AddFileTarget("EnterpriseManagerControl", appDataLogs + "\\EnterpriseManagerControl.log");
            AddFileTarget("CatalogCompiler", appDataLogs + "\\CatalogCompiler.log");
            AddFileTarget("SoftwareCompiler", appDataLogs + "\\SoftwareCompiler.log");
            NLog.LogManager.Configuration = config;
            // Set after the configuration is assigned. The variable is read only when a file name
            // renders, so it is in place before any message is written.
            NLog.LogManager.Configuration.Variables["public_folder"] = PMPointer.GetPublicFolder;
        }

        /// <summary>
        /// Guards every write. False also means the constructor failed before GetLogger.
        /// </summary>
        public bool isNLogInit()
        {
            if (_logger == null)
            {
                Console.WriteLine("Logger is called before NLog is initialized.");
                return false;
            }
            return true;
        }

        /// <summary>
        /// Echoes to the console only while a debugger is attached.
        /// </summary>
        private void WriteToVSConsole(string message)
        {
            if (Debugger.IsAttached)
            {
                Console.WriteLine(message);
            }
        }

        /// <summary>
        /// Takes the version from the name of the folder two levels above the assembly file. For
        /// C:\Root\app-1.2.3\bin\Lib.dll that folder is app-1.2.3, so appver becomes 1.2.3. Returns
        /// false and leaves appver unchanged when the name lacks "app-" or the path cannot be read.
        /// </summary>
        private bool getAppVersion()
        {
            try
            {
                string folderName = Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).Name;
                if (folderName.Contains("app-"))
                {
                    appver = folderName.Replace("app-", "");
                }
                else
                {
                    return false;
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// The entry assembly supplies the process name and version, and the caller of this method
        /// supplies the logger name and version. Returns false, keeping the names the constructor
        /// set, when there is no entry assembly or reading throws.
        /// </summary>
        public bool GetAssembly()
        {
            try
            {
                if (Assembly.GetEntryAssembly() != null)
                {
                    loggerappname = Assembly.GetEntryAssembly().GetName().Name;
                    loggerappver = Assembly.GetEntryAssembly().GetName().Version.ToString();
                    appname = Assembly.GetCallingAssembly().GetName().Name;
                    appver = Assembly.GetCallingAssembly().GetName().Version.ToString();
                }
                else
                {
                    return false;
                }
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// An exception whose message marks a lock failure is logged as a plain warning, with no
        /// dialog and no report. Otherwise the message is logged. With show_msg false it goes
        /// straight to Sentry. With show_msg true the dialog shows the message, the log path and
        /// any attachment, and only OK sends the report, so Cancel leaves the error in the log file
        /// alone.
        /// </summary>
        public void Error(string message, Exception ex = null, bool show_msg = true, string msg_title = "Error", string attachment_file = null)
        {
            if (ex != null && isExceptionLockAquired(ex))
            {
                Warn(message, false, "Warning");
                return;
            }
            WriteToVSConsole(message);
            if (!isNLogInit())
            {
                return;
            }
            _logger.Error(ex, message);
            if (!show_msg)
            {
                SubmitErrorToSentry(ex, attachment_file);
                return;
            }
            var form = new frmLogger(GetFileName(loggername));
            form.Text = msg_title + " from " + loggerappname;
            form.txtMessage.Text = message;
            if (attachment_file != null)
            {
                form.llblAttachment.Text = Path.GetFileName(attachment_file);
                form.llblAttachment.Tag = attachment_file;
            }
            else
            {
                form.llblAttachment.Text = "";
            }
            // Loaded before the dialog opens so the user is known; the scope callback loads it
            // again when the event is built.
            SetUserInfo();
            if (form.ShowDialog() == DialogResult.OK)
            {
                SentryId eventId = SubmitErrorToSentry(ex, attachment_file);
                // A comment equal to the dialog's placeholder text counts as empty, so no feedback
                // is sent for it.
                if (form.txtComment.Text != "" && form.txtComment.Text != "What were you doing before this issue occurred?")
                {
                    if (_user != null)
                    {
                        // The feedback is linked through its id to the event that was just
                        // captured.
                        SentrySdk.CaptureFeedback(form.txtComment.Text, _user.Email, _user.Id, null, null, eventId);
                        return;
                    }
                    MessageBox.Show("Cannot submit user feedback. User information is missing.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
            }
        }

        public void Error(Exception ex, string message, bool show_msg = true, string msg_title = "Error", string attachment_file = null)
        {
            Error(message, ex, show_msg, msg_title, attachment_file);
        }

        /// <summary>
        /// Matched by message text, so only exceptions carrying exactly this phrase are treated as
        /// another running instance.
        /// </summary>
        private bool isExceptionLockAquired(Exception ex)
        {
            return ex.Message.Contains("Couldn't acquire lock, is another instance running");
        }

        /// <summary>
        /// Logs the exception, then opens the change-request form filled with the enterprise,
        /// catalogue and part codes and the user's email. Only OK sends the report, tagged with
        /// those codes. Any feedback puts the selected issue text before the comment.
        /// </summary>
        public void PartError(Exception ex, string message, string ent_code, string cat_code, string pn, string attachment_file = null)
        {
            if (!isNLogInit())
            {
                return;
            }
            _logger.Error(ex, message);
            var form = new frmSymbolChangeRequest();
            form.txtCAT.Text = cat_code;
            form.txtMFG.Text = ent_code;
            form.txtPN.Text = pn;
            if (_user != null)
            {
                form.txtEmail.Text = _user.Email;
            }
            if (form.ShowDialog() == DialogResult.OK)
            {
                SentryId eventId = SubmitPartErrorToSentry(ex, ent_code, cat_code, pn, attachment_file);
                if (form.txtComments.Text != "" && form.txtComments.Text != "What were you doing before this issue occurred?")
                {
                    if (_user != null)
                    {
                        SentrySdk.CaptureFeedback(form.cboIssue.SelectedText + Environment.NewLine + Environment.NewLine + form.txtComments.Text, _user.Email, _user.Id, null, null, eventId);
                        return;
                    }
                    MessageBox.Show("Cannot submit user feedback. User information is missing.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
            }
        }

        /// <summary>
        /// Captures the exception at Error level. The scope callback refreshes the user, attaches
        /// the optional file and the last 200 log lines copied to the temp folder, and tags the
        /// logger and process names and versions.
        /// </summary>
        private SentryId SubmitErrorToSentry(Exception ex, string attachment_file = null)
        {
            return SentrySdk.CaptureException(ex, scope =>
            {
                scope.Level = SentryLevel.Error;
                SetUserInfo();
                if (_user != null)
                {
                    scope.User = _user;
                }
                if (attachment_file != null)
                {
                    scope.AddAttachment(attachment_file, AttachmentType.Default, null);
                }
                // With a temp destination the original log is left untouched. A log shorter than
                // 200 lines is attached as the original file.
                string logFile = TrimLogFile(loggername, 200, PMPointer.GetTempFolder());
                scope.AddAttachment(logFile, AttachmentType.Default, null);
                scope.SetTag("logger", appname);
                scope.SetTag("logger.version", appver);
                scope.SetTag("process.name", loggerappname);
                scope.SetTag("process.version", loggerappver);
            });
        }

        /// <summary>
        /// Works like SubmitErrorToSentry, but attaches 150 log lines and adds the enterprise,
        /// catalogue and part tags.
        /// </summary>
        private SentryId SubmitPartErrorToSentry(Exception ex, string ent_code, string cat_code, string pn, string attachment_file = null)
        {
            return SentrySdk.CaptureException(ex, scope =>
            {
                scope.Level = SentryLevel.Error;
                SetUserInfo();
                if (_user != null)
                {
                    scope.User = _user;
                }
                if (attachment_file != null)
                {
                    scope.AddAttachment(attachment_file, AttachmentType.Default, null);
                }
                string logFile = TrimLogFile(loggername, 150, PMPointer.GetTempFolder());
                scope.AddAttachment(logFile, AttachmentType.Default, null);
                scope.SetTag("logger", appname);
                scope.SetTag("logger.version", appver);
                scope.SetTag("process.name", loggerappname);
                scope.SetTag("process.version", loggerappver);
                scope.SetTag("enterprise.code", ent_code);
                scope.SetTag("catalogue.code", cat_code);
                scope.SetTag("part.number", pn);
            });
        }

        /// <summary>
        /// Logs at Fatal level. A report is sent only when show_msg is true and the user presses
        /// OK, so show_msg false writes the log entry alone. Errors from the dialog, the capture or
        /// the feedback are swallowed, so this path does not throw again.
        /// </summary>
        public void Fatal(string message, Exception ex = null, bool show_msg = true, string msg_title = "Fatal Error", string attachment_file = null)
        {
            WriteToVSConsole(message);
            if (!isNLogInit())
            {
                return;
            }
            _logger.Fatal(ex, message);
            try
            {
                if (show_msg)
                {
                    var form = new frmLogger(GetFileName(loggername));
                    form.Text = msg_title;
                    form.txtMessage.Text = message;
                    if (form.ShowDialog() == DialogResult.OK)
                    {
                        // Built inline in the same way as SubmitErrorToSentry, with Fatal level,
                        // 150 log lines and no process version tag.
                        SentryId eventId = SentrySdk.CaptureException(ex, scope =>
                        {
                            scope.Level = SentryLevel.Fatal;
                            SetUserInfo();
                            if (_user != null)
                            {
                                scope.User = _user;
                            }
                            if (attachment_file != null)
                            {
                                scope.AddAttachment(attachment_file, AttachmentType.Default, null);
                            }
                            string logFile = TrimLogFile(loggername, 150, PMPointer.GetTempFolder());
                            scope.AddAttachment(logFile, AttachmentType.Default, null);
                            scope.SetTag("logger", appname);
                            scope.SetTag("logger.version", appver);
                            scope.SetTag("process.name", loggerappname);
                        });
                        if (form.txtComment.Text != "" && form.txtComment.Text != "What were you doing before this issue occurred?")
                        {
                            if (_user != null)
                            {
                                SentrySdk.CaptureFeedback(form.txtComment.Text, _user.Email, _user.Id, null, null, eventId);
                            }
                            else
                            {
                                MessageBox.Show("Cannot submit user feedback. User information is missing.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        public void Fatal(Exception ex, string message, bool show_msg = true, string msg_title = "Fatal Error", string attachment_file = null)
        {
            Fatal(message, ex, show_msg, msg_title, attachment_file);
        }

        /// <summary>
        /// Info and Warn show no message box by default. When one is asked for, it appears after
        /// the log write.
        /// </summary>
        public void Info(string message, bool show_msg = false)
        {
            if (Debugger.IsAttached)
            {
                Console.WriteLine(message);
            }
            if (!isNLogInit())
            {
                return;
            }
            _logger.Info(message);
            if (show_msg)
            {
                MessageBox.Show(message);
            }
        }

        public void Warn(string message, bool show_msg = false, string msg_title = "Warning")
        {
            if (Debugger.IsAttached)
            {
                Console.WriteLine(message);
            }
            if (!isNLogInit())
            {
                return;
            }
            _logger.Warn(message);
            if (show_msg)
            {
                MessageBox.Show(message, msg_title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        /// <summary>
        /// Shows a message box by default. The file rules start at Info, so this NLog call writes
        /// nothing to the configured files.
        /// </summary>
        public void Debug(string message, bool show_msg = true)
        {
            if (Debugger.IsAttached)
            {
                Console.WriteLine(message);
            }
            if (!isNLogInit())
            {
                return;
            }
            _logger.Debug(message);
            if (show_msg)
            {
                MessageBox.Show(message);
            }
        }

        /// <summary>
        /// Renders the FileName layout of the target named appname, or of this logger's own name
        /// when appname is empty, using a blank event; this also fills in the public folder
        /// variable. An unknown name leaves the target null, shows a message box and returns an
        /// empty string.
        /// </summary>
        public string GetFileName(string appname = "")
        {
            string fileName = "";
            try
            {
                if (appname == "")
                {
                    appname = loggername;
                }
                var target = NLog.LogManager.Configuration.FindTargetByName(appname) as FileTarget;
                var logEvent = new NLog.LogEventInfo();
                fileName = target.FileName.Render(logEvent);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Unable to retreive log file for " + appname + ". Error: " + ex.ToString());
            }
            return fileName;
        }

        /// <summary>
        /// Deletes the log only when it is larger than 5,000,000 bytes. All errors are ignored.
        /// </summary>
        public void DeleteLogFile(string appname)
        {
            try
            {
                string fileName = GetFileName(appname);
                if (File.Exists(fileName) && new FileInfo(fileName).Length > 5000000L)
                {
                    File.Delete(fileName);
                }
            }
            catch
            {
            }
        }

        public string TrimLogFile(string appname, int rows, string destinationFolder = "")
        {
            string fileName = "";
            try
            {
                fileName = GetFileName(appname);
                if (File.Exists(fileName))
                {
                    if (destinationFolder == "")
                    {
                        destinationFolder = Path.GetDirectoryName(fileName);
                    }
                    string[] lines = File.ReadAllLines(fileName);
                    if (lines.Length >= rows)
                    {
                        fileName = Path.Combine(destinationFolder, appname + ".log");
                        File.WriteAllLines(fileName, lines.Skip(Math.Max(0, lines.Length - rows)));
                    }
                }
            }
            catch
            {
            }
            return fileName;
        }

        /// <summary>
        /// Reads the stored user through PMAccess. A missing credentials file or any error clears
        /// _user, but a null result from GetUser keeps the previous value. The username also fills
        /// the email field.
        /// </summary>
        public void SetUserInfo()
        {
            try
            {
                var access = new PMAccess();
                if (!File.Exists(access.xmlpath))
                {
                    _user = null;
                    return;
                }
                UserInformation user = access.GetUser();
                if (user != null)
                {
                    _user = new SentryUser { Id = user.Id, Username = user.Username, Email = user.Username };
                }
            }
            catch
            {
                _user = null;
            }
        }

        /// <summary>
        /// Opens the file with the program the shell associates with it; the path comes from this
        /// logger's own target.
        /// </summary>
        public void OpenLogFile()
        {
            string fileName = GetFileName("");
            if (File.Exists(fileName))
            {
                new Process { StartInfo = { FileName = fileName, WindowStyle = ProcessWindowStyle.Normal, CreateNoWindow = true, UseShellExecute = true } }.Start();
                return;
            }
            MessageBox.Show("Cannot open log file " + fileName);
        }

        /// <summary>
        /// Opens the log's folder through the shell, or shows a message when that folder does not
        /// exist.
        /// </summary>
        public void OpenLogFolder()
        {
            string folder = Path.GetDirectoryName(GetFileName(""));
            if (Directory.Exists(folder))
            {
                new Process { StartInfo = { FileName = folder, WindowStyle = ProcessWindowStyle.Normal, CreateNoWindow = true, UseShellExecute = true } }.Start();
                return;
            }
            MessageBox.Show("Cannot open log folder " + folder);
        }
    }
}
