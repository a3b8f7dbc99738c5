/*
 * Adds Java Access Bridge support to every Java runtime listed in the machine registry as part of
 * an installer transaction, and takes it away again on uninstall. After Commit, the JRE folders
 * come from the 32-bit and 64-bit registry views. Each existing folder is probed with java.exe for
 * 32-bit and 64-bit support, gets the matching bridge files from the JAB folder beside this
 * assembly, and then has jabswitch -enable run on it. Uninstall runs jabswitch -disable on the
 * same folders before the base uninstall, then deletes this assembly's folder. The JAB steps catch
 * and log their own exceptions, so a failure there never stops the transaction.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration.Install;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using Microsoft.Win32;
using SOLDEREX.COMMON.LOG;
using SOLDEREX.RPA.STUDIO.INSTALLACTIONS.My;

namespace SOLDEREX.RPA.STUDIO.INSTALLACTIONS
{
    /// <summary>
    /// RunInstaller(true) is what makes installer tooling such as InstallUtil or setup custom
    /// actions create this class and call its transaction methods.
    /// </summary>
    [System.ComponentModel.RunInstaller(true)]
    public class JABInstaller : Installer
    {

        //Installer overrides to complete the install transaction.
        #region Overriden Installer Methods 

        /// <summary>
        /// Overriden method
        /// </summary>
        /// <remarks></remarks>
        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                // components is only non-null after InitializeComponent has run, so the null check
                // covers a partly built instance.
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                // Runs in finally so the base Installer is disposed even if disposing the
                // container throws.
                base.Dispose(disposing);
            }
        }
        /// <summary>
        /// Container created by InitializeComponent; nothing is added to it in this class, so
        /// disposing it only releases the container itself.
        /// </summary>
        private System.ComponentModel.IContainer components;
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }

        /// <summary>
        /// The constructor only sets up the components container; all JAB work waits for Commit or
        /// Uninstall.
        /// </summary>
        public JABInstaller() : base()
        {

            //This call is required by the Designer.
            InitializeComponent();

        }

        /// <summary>
        /// Called after the installation to complete the install transaction.
        /// </summary>
        /// <param name="stateSaver">An <see cref="IDictionary"/> object that contains the the state of the computer before installation.</param>
        public override void Install(IDictionary stateSaver)
        {
            // No JAB work happens here; the bridge files are copied in Commit, which the installer
            // framework calls only once every Install step has succeeded, so a rolled-back install
            // leaves the JREs untouched.
            base.Install(stateSaver);

        }
        public override void Uninstall(IDictionary savedState)
        {
            // JAB is disabled before the base uninstall runs; UninstallJAB swallows its own
            // errors, so a missing or broken JRE never blocks removal.
            UninstallJAB();
            base.Uninstall(savedState);
        }
        protected override void OnAfterUninstall(IDictionary savedState)
        {

            // The base call raises the AfterUninstall event first, and the folder is deleted only
            // after that.
            base.OnAfterUninstall(savedState);
            DeleteUninstalledFolders();
        }
        private void DeleteUninstalledFolders()
        {
            // This is the same folder whose JAB subfolder supplies the files copied in
            // CopyFilesToJreForArch; deleting it removes those source files along with the
            // installed binaries.
            string instDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            try
            {
                if (MyProject.Computer.FileSystem.DirectoryExists(instDirectory))
                {
                    // DeleteAllContents removes the whole tree recursively; any failure, such as a
                    // locked file, is logged with an empty message and uninstall carries on.
                    MyProject.Computer.FileSystem.DeleteDirectory(instDirectory, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents);
                }
            }
            catch (Exception ex)
            {
                Logger.Write(ex, "");
            }
        }
        public override void Rollback(IDictionary savedState)
        {

            // Nothing JAB-specific to undo here, because the copy and enable steps only run from
            // Commit.
            base.Rollback(savedState);
        }

        /// <summary>
        /// Called after installation to complete the install transaction.
        /// </summary>
        /// <param name="savedState">An <see cref="IDictionary"/> object that contains the the state of the computer after installation.</param>
        public override void Commit(IDictionary savedState)
        {
            base.Commit(savedState);
            // base.Commit runs first so the transaction is recorded before any JRE is changed;
            // InstallJAB never throws back to the caller.
            InstallJAB();
        }
        #endregion

        /// <summary>
        /// Gets the JRE list, then for each existing folder copies the files for whichever
        /// architectures it supports and enables the bridge.
        /// </summary>
        private void InstallJAB()
        {
            Logger.Write("Looking in registry..", LogMsgType.Verbose);
            try
            {

                // Look for registry entries
                string detectedJREs = FindJREDirectory();

                // If we didn't find JRE, log it and move on
                if (string.IsNullOrEmpty(detectedJREs))
                {
                    // FindJREDirectory returns null when no registry entry was found and also when
                    // the registry read failed before anything was collected.
                    Logger.Write("Failed to find JRE installation directory", LogMsgType.Error);
                }
                else
                {
                    // Empty entries can appear here, because a missing registry value is added as
                    // an empty string, e.g. "C:\A;" splits into "C:\A" and "".
                    string[] detectedJREsArr = detectedJREs.Split(';');
                    Logger.Write("Found JRE in the following locations:", LogMsgType.Verbose);

                    // Pre-process array
                    // Remove trailing \
                    // Remove any duplicates
                    string[] distinctJREs = detectedJREsArr.Select(x => x.TrimEnd('\\')).Distinct().ToArray();

                    // For each JRE, copy the necessary JAB files
                    for (int i = 0; i < distinctJREs.Length; i++)
                    {
                        string detectedJRE = distinctJREs[i];
                        Logger.Write(detectedJRE, LogMsgType.Verbose);

                        // If the path is not correct then move on to the next JRE
                        if (!Directory.Exists(detectedJRE))
                        {
                            Logger.Write("Java directory does not exist or is misconfigured", LogMsgType.Error);
                            continue;
                        }

                        // The two probes are independent, so a JRE that passes both gets both file
                        // sets, and one that passes neither gets no files.
                        if (IsJavaArchInstalled(detectedJRE, JavaArch.x86))
                        {
                            Logger.Write("Copying 32-bit files", LogMsgType.Verbose);
                            CopyFilesToJreForArch(JavaArch.x86, detectedJRE);

                        }

                        if (IsJavaArchInstalled(detectedJRE, JavaArch.x64))
                        {
                            Logger.Write("Copying 64-bit files", LogMsgType.Verbose);
                            CopyFilesToJreForArch(JavaArch.x64, detectedJRE);
                        }

                        // Finally call jabswitch to enable JAB
                        EnableJavaAccessBridge(detectedJRE);
                    }


                }
            }
            catch (Exception ex)
            {
                // Any exception that escapes the loop ends processing of the remaining JREs.
                Logger.Write(ex, "Failed to install JAB");
            }
        }
        /// <summary>
        /// Uses the same discovery, trimming and de-duplication as InstallJAB, but only runs
        /// jabswitch -disable. No copied files are removed.
        /// </summary>
        private void UninstallJAB()
        {
            Logger.Write("Looking in registry..", LogMsgType.Verbose);
            try
            {

                // Look for registry entries
                string detectedJREs = FindJREDirectory();

                // If we didn't find JRE, log it and move on
                if (string.IsNullOrEmpty(detectedJREs))
                {
                    Logger.Write("Failed to find JRE installation directory", LogMsgType.Error);
                }
                else
                {
                    string[] detectedJREsArr = detectedJREs.Split(';');
                    Logger.Write("Found JRE in the following locations:", LogMsgType.Verbose);

                    // Pre-process array
                    // Remove trailing \
                    // Remove any duplicates
                    string[] distinctJREs = detectedJREsArr.Select(x => x.TrimEnd('\\')).Distinct().ToArray();

                    // For each JRE, disable JAB
                    for (int i = 0; i < distinctJREs.Length; i++)
                    {
                        string detectedJRE = distinctJREs[i];
                        Logger.Write(detectedJRE, LogMsgType.Verbose);

                        // If the path is not correct then move on to the next JRE
                        if (!Directory.Exists(detectedJRE))
                        {
                            Logger.Write("Java directory does not exist or is misconfigured", LogMsgType.Error);
                            continue;
                        }

                        // Finally call jabswitch to disable JAB
                        DisableJavaAccessBridge(detectedJRE);
                    }


                }
            }
            catch (Exception ex)
            {
                Logger.Write(ex, "Failed to uninstall JAB");
            }
        }

        /// <summary>
        /// Returns a semicolon-joined list of JRE folders, or null if none were found. Both the
        /// 32-bit and 64-bit registry views are read. On a 32-bit OS the 64-bit view opens the
        /// 32-bit keys again, and the later Distinct removes the duplicates that result.
        /// </summary>
        private string FindJREDirectory()
        {
            const string JRE_REGISTRY_KEY = @"SOFTWARE\JavaSoft\Java Runtime Environment";
            string ret = null;
            try
            {
                // Java 32bit can exist on client machines
                RegistryView[] arrViews = { RegistryView.Registry32, RegistryView.Registry64 };
                // Registry32 is read before Registry64, so 32-bit JRE entries come first in the
                // returned list.
                for (int nIndex = 0; nIndex < arrViews.Length; nIndex++)
                {
                    RegistryView view = arrViews[nIndex];
                    using (RegistryKey localMachineKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, view))
                    {

                        #region Search for the JRE installation directory
                        // Look for JRE installations in the registry

                        if (localMachineKey != null)
                        {
                            using (RegistryKey regKey = localMachineKey.OpenSubKey(JRE_REGISTRY_KEY))
                            {

                                if (regKey != null)
                                {
                                    // Each subkey name under the JRE key is one installed version.
                                    string[] versionNames = regKey.GetSubKeyNames();

                                    if ((versionNames != null) && versionNames.Length > 0)
                                    {
                                        foreach (string versionName in versionNames)
                                        {
                                            using (RegistryKey versionKey = regKey.OpenSubKey(versionName))
                                            {
                                                // A version key that has subkeys is read only
                                                // through its MSI subkey's INSTALLDIR value. A
                                                // version key with no subkeys is read through its
                                                // own JavaHome value.
                                                if (versionKey.GetSubKeyNames().Length > 0)
                                                {
                                                    using (RegistryKey msiKey = versionKey.OpenSubKey("MSI"))
                                                    {
                                                        if (msiKey != null)
                                                        {
                                                            // The first value stands alone and later ones get a
                                                            // leading ";". Convert.ToString turns a missing
                                                            // value into "", which can leave a trailing or
                                                            // doubled separator.
                                                            ret = string.IsNullOrEmpty(ret) ? Convert.ToString(msiKey.GetValue("INSTALLDIR")) : ret + ";" + Convert.ToString(msiKey.GetValue("INSTALLDIR"));
                                                        }

                                                    }

                                                    // Skips the JavaHome read even when there was no MSI
                                                    // subkey, so that version adds nothing to the list.
                                                    continue;
                                                }

                                                ret = string.IsNullOrEmpty(ret) ? Convert.ToString(versionKey.GetValue("JavaHome")) : ret + ";" + Convert.ToString(versionKey.GetValue("JavaHome"));
                                            }

                                        }

                                    }

                                }

                            }

                        }
                        #endregion
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception stops the search, but any folders already collected are still
                // returned.
                Logger.Write(ex, "Failed to read JRE locations from registry");
            }
            return ret;
        }

        /// <summary>
        /// Runs "java.exe -d32 -version" or "-d64 -version" in the JRE's bin folder and decides
        /// from the text java writes to standard error.
        /// </summary>
        private bool IsJavaArchInstalled(string path, JavaArch arch)
        {

            // Any value other than x86, including Unknown, is probed as 64-bit.
            string archArg = arch == JavaArch.x86 ? "32" : "64";

            Process process = new Process
            {
                StartInfo = new ProcessStartInfo($"\"{path}\\bin\\java.exe\"")
                {
                    Arguments = $" -d{archArg} -version",
                    LoadUserProfile = true,
                    CreateNoWindow = true,
                    UseShellExecute = false,
                    RedirectStandardError = true,
                    RedirectStandardOutput = true
                }
            };

            string psOutput = null;
            try
            {

                process.Start();
                // Standard output is read and discarded; java -version writes its report to
                // standard error, which is the stream that gets checked.
                process.StandardOutput.ReadToEnd();
                psOutput = process.StandardError.ReadToEnd();


                process.WaitForExit();
            }
            catch (Exception ex)
            {
                // If java.exe is missing or fails to start, psOutput stays null and the method
                // returns false.
                Logger.Write(ex, "Failed to check JRE architecure at " + path);
            }
            process.Dispose();

            // When attempting to verify an architecture   
            // if its unsupported you'll see this error
            if (psOutput != null && !psOutput.Contains("Error: This Java instance does not support"))
            {
                Logger.Write("Found JRE for " + Enum.GetName(typeof(JavaArch), arch) + Environment.NewLine + psOutput, LogMsgType.Verbose);
                return true;
            }

            Logger.Write("The JRE for " + Enum.GetName(typeof(JavaArch), arch) + " does not exist" + Environment.NewLine + psOutput, LogMsgType.Verbose);
            return false;
        }

        /// <summary>
        /// Copies the bridge files for one architecture into a JRE and the Windows system folder.
        /// Target folders are written as %JAVAHOME% and %WINDOWSHOME% templates, and both variables
        /// are set for this process only and restored in finally.
        /// </summary>
        private void CopyFilesToJreForArch(JavaArch arch, string jrePath)
        {

            // Set environment variables for bootstrap scripts to read
            // See https://docs.oracle.com/javase/8/docs/technotes/guides/access/wiabugfix.html#mozilla
            string oldJAVAHOMEValue = Environment.GetEnvironmentVariable("JAVAHOME");
            string oldWINDOWSHOMEValue = Environment.GetEnvironmentVariable("WINDOWSHOME");
            // On a 32-bit OS, or for a 64-bit JRE, the target is the native System folder.
            string windowsHomeValue = Environment.GetFolderPath(Environment.SpecialFolder.System);
            if (Environment.Is64BitOperatingSystem && (arch == JavaArch.x86))
            {
                // A 32-bit JRE on a 64-bit OS gets its WindowsAccessBridge DLL in the SystemX86
                // (SysWOW64) folder instead.
                windowsHomeValue = Environment.GetFolderPath(Environment.SpecialFolder.SystemX86);
            }

            try
            {
                // Log old Environment variables
                Logger.Write(string.Format("%{0}% was set to: {1}", "JAVAHOME", oldJAVAHOMEValue), LogMsgType.Verbose);
                Logger.Write(string.Format("%{0}% was set to: {1}", "WINDOWSHOME", oldWINDOWSHOMEValue), LogMsgType.Verbose);

                // Set new Environment variables
                Logger.Write(string.Format("Setting %{0}% to: {1}", "JAVAHOME", jrePath), LogMsgType.Verbose);
                // Set at process level so that ExpandEnvironmentVariables below resolves
                // %JAVAHOME%; the machine and user environments are not changed.
                Environment.SetEnvironmentVariable("JAVAHOME", jrePath);

                Logger.Write(string.Format("Setting %{0}% to: {1}", "WINDOWSHOME", windowsHomeValue), LogMsgType.Verbose);
                Environment.SetEnvironmentVariable("WINDOWSHOME", windowsHomeValue);

                Dictionary<string, string> filesToCopy = null;

                // On a 64-bit OS the file names carry -32 or -64 suffixes by architecture. On a
                // 32-bit OS the unsuffixed names are used whatever arch was passed.
                if (Environment.Is64BitOperatingSystem)
                {
                    switch (arch)
                    {
                        case JavaArch.x86:
                            Logger.Write("Copying 32-bit JAB files for 64-bit OS", LogMsgType.Verbose);
                            filesToCopy = new Dictionary<string, string>
                            {
                                {"WindowsAccessBridge-32.dll", "%WINDOWSHOME%" },
                                {"JavaAccessBridge-32.dll",   "%JAVAHOME%\\bin" },
                                {"JAWTAccessBridge-32.dll",   "%JAVAHOME%\\bin" },
                                {"accessibility.properties",  "%JAVAHOME%\\Lib"  },
                                {"access-bridge-32.jar",      "%JAVAHOME%\\lib\\ext" },
                                {"jaccess.jar",               "%JAVAHOME%\\Lib\\ext" }
                            };
                            break;
                        case JavaArch.x64:
                            Logger.Write("Copying 64-bit JAB files for 64-bit OS", LogMsgType.Verbose);
                            filesToCopy = new Dictionary<string, string>
                            {
                                {"WindowsAccessBridge-64.dll", "%WINDOWSHOME%" },
                                {"JavaAccessBridge-64.dll",   "%JAVAHOME%\\bin" },
                                {"JAWTAccessBridge-64.dll",   "%JAVAHOME%\\bin" },
                                {"accessibility.properties",  "%JAVAHOME%\\Lib"  },
                                {"access-bridge-64.jar",      "%JAVAHOME%\\lib\\ext" },
                                {"jaccess.jar",               "%JAVAHOME%\\Lib\\ext" }
                            };
                            // An Unknown arch on a 64-bit OS matches no case, so filesToCopy stays
                            // null and nothing is copied.
                            break;
                    }

                }
                else
                {
                    Logger.Write("Copying 32-bit JAB files for 32-bit OS", LogMsgType.Verbose);
                    filesToCopy = new Dictionary<string, string>
                    {
                        {"WindowsAccessBridge.dll", "%WINDOWSHOME%" },
                        {"JavaAccessBridge.dll",    "%JAVAHOME%\\bin" },
                        {"JAWTAccessBridge.dll",   "%JAVAHOME%\\bin" },
                        {"accessibility.properties", "%JAVAHOME%\\Lib"  },
                        {"access-bridge.jar",      "%JAVAHOME%\\lib\\ext" },
                        {"jaccess.jar",               "%JAVAHOME%\\Lib\\ext" }
                    };
                }

                if (filesToCopy != null)
                {
                    foreach (KeyValuePair<string, string> fileKvp in filesToCopy)
                    {
                        try
                        {
                            // Example: with JAVAHOME set to C:\Java\jre, the pair
                            // ("JavaAccessBridge-64.dll", "%JAVAHOME%\bin") gives
                            // C:\Java\jre\bin\JavaAccessBridge-64.dll. The Lib/lib casing makes no
                            // difference to Windows paths.
                            string targetFile = string.Format("{0}\\{1}", Environment.ExpandEnvironmentVariables(fileKvp.Value), fileKvp.Key);

                            // Files already present are never overwritten, so an existing bridge
                            // version in the JRE is kept.
                            if (!File.Exists(targetFile))
                            {
                                Logger.Write(string.Format(@"Copying {0}\JAB\{1} to {2}", Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), fileKvp.Key, Environment.ExpandEnvironmentVariables(fileKvp.Value)), LogMsgType.Verbose);
                                // The source is the JAB subfolder next to this assembly. If it or
                                // the target folder is missing, File.Copy throws and only this
                                // file is skipped.
                                File.Copy(string.Format(@"{0}\JAB\{1}", Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), fileKvp.Key), targetFile);

                            }
                            else
                            {
                                Logger.Write(string.Format(@"File {0} already exists", targetFile), LogMsgType.Verbose);
                            }
                        }
                        catch (Exception ex)
                        {
                            // Per-file catch: one failed copy does not stop the remaining files.
                            Logger.Write(ex, "Failed to copy file " + fileKvp.Key);
                        }
                    }
                }



            }
            catch (Exception ex)
            {
                Logger.Write(ex, "Failed to copy JAB files");
            }
            finally
            {
                // Runs even after a failure, so the process environment is left as it was before
                // this call.
                Logger.Write("Resetting environment variables:", LogMsgType.Verbose);
                // restore environment variables
                Environment.SetEnvironmentVariable("JAVAHOME", oldJAVAHOMEValue);
                Logger.Write(string.Format("Reset %{0}% back to: {1}", "JAVAHOME", Environment.GetEnvironmentVariable("JAVAHOME")), LogMsgType.Verbose);

                Environment.SetEnvironmentVariable("WINDOWSHOME", oldWINDOWSHOMEValue);
                Logger.Write(string.Format("Reset %{0}% back to: {1}", "WINDOWSHOME", Environment.GetEnvironmentVariable("WINDOWSHOME")), LogMsgType.Verbose);
            }
        }

        /// <summary>
        /// Runs "jabswitch.exe -enable" from the JRE's bin folder and logs whatever it writes to
        /// either stream.
        /// </summary>
        private void EnableJavaAccessBridge(string jrePath)
        {
            Process process = new Process
            {
                StartInfo = new ProcessStartInfo($"\"{jrePath}\\bin\\jabswitch.exe\"")
                {
                    Arguments = "-enable",
                    LoadUserProfile = true,
                    CreateNoWindow = true,
                    UseShellExecute = false,
                    RedirectStandardError = true,
                    RedirectStandardOutput = true
                }
            };

            string output = null;
            string psError = null;
            try
            {
                process.Start();

                // Both streams are read to the end before WaitForExit, so the process has finished
                // writing by the time it is awaited.
                output = process.StandardOutput.ReadToEnd();
                psError = process.StandardError.ReadToEnd();

                process.WaitForExit();

                if (!string.IsNullOrEmpty(output))
                {
                    Logger.Write(output, LogMsgType.Verbose);
                }

                if (!string.IsNullOrEmpty(psError))
                {
                    Logger.Write(psError, LogMsgType.Verbose);
                }
            }
            catch (Exception ex)
            {
                // A missing jabswitch.exe, as in JREs that do not ship it, ends up here and is
                // only logged.
                Logger.Write(ex, "Failed to enable Java Access Bridge for JRE at  " + jrePath);
            }
            // Disposed outside the try so the process handle is released on both paths.
            process.Dispose();
        }
        /// <summary>
        /// Same as EnableJavaAccessBridge except for the -disable argument.
        /// </summary>
        private void DisableJavaAccessBridge(string jrePath)
        {
            Process process = new Process
            {
                StartInfo = new ProcessStartInfo($"\"{jrePath}\\bin\\jabswitch.exe\"")
                {
                    Arguments = "-disable",
                    LoadUserProfile = true,
                    CreateNoWindow = true,
                    UseShellExecute = false,
                    RedirectStandardError = true,
                    RedirectStandardOutput = true
                }
            };

            string output = null;
            string psError = null;
            try
            {
                process.Start();

                output = process.StandardOutput.ReadToEnd();
                psError = process.StandardError.ReadToEnd();

                process.WaitForExit();

                if (!string.IsNullOrEmpty(output))
                {
                    Logger.Write(output, LogMsgType.Verbose);
                }

                if (!string.IsNullOrEmpty(psError))
                {
                    Logger.Write(psError, LogMsgType.Verbose);
                }
            }
            catch (Exception ex)
            {
                Logger.Write(ex, "Failed to disable Java Access Bridge for JRE at  " + jrePath);
            }
            process.Dispose();
        }

        /// <summary>
        /// Only x86 and x64 are passed in this class. Unknown would be probed as 64-bit and would
        /// copy nothing on a 64-bit OS.
        /// </summary>
        private enum JavaArch
        {
            x86,
            x64,
            Unknown
        }
    }
}
