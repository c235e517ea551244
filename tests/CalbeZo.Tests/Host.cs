// What the tests share: the client's settings pointed at the stand-ins, the restore window created and shown as
// the COM host does, the answers to its message boxes, and the members of the forms that the tests reach.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using TestSupport;
using Xunit;

namespace CalbeZo.Tests
{
    static class Host
    {
        // The key as the client keeps it for AES-256 (method 7): the user's short key padded to 32 characters with
        // Chr(219), stored DES-encrypted (Preferences.EncryptPW), as the backup writes it into each row's Attributes.
        public static readonly string Key = "file-key-42".PadRight(32, (char)219);

        /// <summary>The SQL Server stand-in with an empty catalogue, and the settings that the window reads.</summary>
        public static SqlServerStandIn Catalogue(string culture = "English US")
        {
            SqlServerStandIn sql = SqlServerStandIn.Shared;
            sql.WriteSettings();
            foreach (string path in new[] { SqlServerStandIn.SettingsKey, @"SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings" })
                using (RegistryKey key = Registry.LocalMachine.CreateSubKey(path))
                {
                    key.SetValue("Culture", culture);
                    key.SetValue("DLog", "False");
                    key.SetValue("LocalTransfer", "False");
                    key.SetValue("CS", "False");
                    key.SetValue("DownloadRetryCount", "1");
                    key.SetValue("LogFolder", sql.Folder);
                    key.SetValue("LogLevel", "3");
                    key.SetValue("RestoreFolder", sql.Folder);
                }
            foreach (string table in new[] { "Catalog", "SetNames", "Patch", "LongPaths", "LongPaths256", "Schedules" })
                sql.Execute("DELETE FROM [" + table + "]");
            return sql;
        }

        public static void SetSetting(string name, string value)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(SqlServerStandIn.SettingsKey))
                key.SetValue(name, value);
        }

        public static int AddSet(SqlServerStandIn sql, string name)
        {
            sql.Execute("INSERT INTO SetNames ([Name]) VALUES (@p0)", name);
            return Convert.ToInt32(sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", name));
        }

        /// <summary>
        /// A backed-up file of a set as the backup writes it into the catalogue ([File] its path in capitals, [Filename]
        /// as it is): on the server (Status 2) under
        /// /&lt;subFolder&gt;/&lt;storeName&gt;, prepared with AES-256 under Key, which Attributes keeps encrypted.
        /// </summary>
        public static int AddFile(SqlServerStandIn sql, int setId, string path, string subFolder, string storeName, long size, int restore = 0)
        {
            sql.Execute("INSERT INTO [Catalog] (DateStamp, SetNameID, Extension, [File], [Restore], [Status], Attributes, [Filename], StoreMethod, " +
                "StoreName, LPathID, OrigSize, PrepSize, EncryptMethod, SubFolder, Patch, Plugin, ModifiedDate, BackupLocation, FileIndex) " +
                "VALUES (@p0, @p1, '001', @p2, @p3, 2, @p4, @p5, 1, @p6, 0, @p7, @p7, 7, @p8, 0, '', @p0, '', @p9)",
                DateTime.Today, setId, path.ToUpperInvariant(), restore, BackupServerStandIn.Encrypt(Key), path, storeName, size, subFolder, path.LastIndexOf('\\'));
            return Convert.ToInt32(sql.Scalar("SELECT MAX(ID) FROM [Catalog]"));
        }

        /// <summary>Points the Preferences row at the server, with the folder where restores keep their work files.</summary>
        public static void UseServer(SqlServerStandIn sql, BackupServerStandIn server, string workFolder)
        {
            IDictionary<string, string> values = server.PreferencesValues;
            sql.Execute("UPDATE Preferences SET FTPLogin = @p0, FTPPassword = @p1, ServerURL = @p2, FTPPort = @p3, Authentication = @p4, TempPath = @p5, PatchRefPath = @p5",
                values["FTPLogin"], values["FTPPassword"], values["ServerURL"], values["FTPPort"], values["Authentication"], workFolder);
        }

        /// <summary>Puts the stored copy of a file on the server as the backup makes it: prepared by the preparation
        /// engine, handed the key as the catalogue keeps it.</summary>
        public static long Store(BackupServerStandIn server, string remotePath, string fileName, string text)
        {
            string original = Path.Combine(Path.GetDirectoryName(server.Folder), "originals", fileName);
            Directory.CreateDirectory(Path.GetDirectoryName(original));
            File.WriteAllText(original, text);
            var engine = new ScanLibrary.ScanEngine { EncryptMethod = 7, SecureKey = BackupServerStandIn.Encrypt(Key) };
            return engine.PrepareFile(original, server.FileOf(remotePath));
        }

        /// <summary>Pumps the window's messages until done() holds, at most tries times 100 ms.</summary>
        public static void PumpUntil(Func<bool> done, int tries = 100)
        {
            for (int i = 0; i < tries && !done(); i++)
                Pump(100);
        }

        public static void Pump(int milliseconds = 200)
        {
            DateTime end = DateTime.Now.AddMilliseconds(milliseconds);
            while (DateTime.Now < end)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
            }
        }

        public static T Get<T>(object target, string name)
        {
            for (Type type = target.GetType(); type != null; type = type.BaseType)
            {
                FieldInfo field = type.GetField(name, BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public);
                if (field != null) return (T)field.GetValue(target);
                PropertyInfo property = type.GetProperty(name, BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public);
                if (property != null) return (T)property.GetValue(target);
            }
            throw new MissingMemberException(target.GetType().Name, name);
        }

        public static object Call(object target, string name, params object[] args)
        {
            MethodInfo method = target.GetType().GetMethods(BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public)
                .Single(m => m.Name == name && m.GetParameters().Length == args.Length);
            try { return method.Invoke(target, args); }
            catch (TargetInvocationException ex) { throw ex.InnerException; }
        }
    }

    /// <summary>
    /// Keeps the exceptions that no thread caught while it lives: the test host survives them, a real process (the
    /// example) does not.
    /// </summary>
    sealed class UncaughtExceptions : IDisposable
    {
        public readonly List<string> Seen = new List<string>();

        public UncaughtExceptions() => AppDomain.CurrentDomain.UnhandledException += Record;

        private void Record(object sender, UnhandledExceptionEventArgs e) => Seen.Add(e.ExceptionObject.ToString());

        public void Dispose() => AppDomain.CurrentDomain.UnhandledException -= Record;
    }

    /// <summary>Answers the message boxes that come up while it lives, and keeps their texts.</summary>
    sealed class MessageBoxes : IDisposable
    {
        private readonly Timer timer = new Timer { Interval = 50 };
        public readonly List<string> Seen = new List<string>();

        public MessageBoxes(DialogResult answer)
        {
            timer.Tick += (s, e) =>
            {
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                {
                    Seen.Add(box.Text + ": " + string.Join(" ", Texts(box)));
                    box.DialogResult = answer;
                }
            };
            timer.Start();
        }

        private static IEnumerable<string> Texts(Control control)
        {
            foreach (FieldInfo field in control.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic))
                if (field.FieldType == typeof(string) && field.GetValue(control) is string text && text.Length > 0)
                    yield return text;
        }

        public void Dispose() => timer.Dispose();
    }
}

namespace CalbeZo.Tests
{
    sealed class TempFolder : IDisposable
    {
        public readonly string Path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "calbezo-" + Guid.NewGuid().ToString("N"));

        public TempFolder() => Directory.CreateDirectory(Path);

        public string Sub(string name)
        {
            string sub = System.IO.Path.Combine(Path, name);
            Directory.CreateDirectory(sub);
            return sub;
        }

        public void Dispose()
        {
            try { Directory.Delete(Path, true); } catch (IOException) { }
        }
    }
}
