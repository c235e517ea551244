// What the tests share: the client's settings pointed at the stand-ins, the restore window created and shown as
// the COM host does, the answers to its message boxes, and the members of the forms that the tests reach.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using TestSupport;

namespace CalbeZo.Tests
{
    static class Host
    {
        /// <summary>The SQL Server stand-in with an empty catalogue, and the settings that the window reads.</summary>
        public static SqlServerStandIn Catalogue(string culture = "English US")
        {
            SqlServerStandIn sql = SqlServerStandIn.Shared;
            sql.WriteSettings();
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(SqlServerStandIn.SettingsKey))
                key.SetValue("Culture", culture);
            foreach (string table in new[] { "Catalog", "SetNames", "Patch", "LongPaths", "LongPaths256", "Schedules" })
                sql.Execute("DELETE FROM [" + table + "]");
            return sql;
        }

        public static int AddSet(SqlServerStandIn sql, string name)
        {
            sql.Execute("INSERT INTO SetNames ([Name]) VALUES (@p0)", name);
            return Convert.ToInt32(sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", name));
        }

        /// <summary>A backed-up file of a set, as the backup writes it into the catalogue (Status 2: on the server).</summary>
        public static int AddFile(SqlServerStandIn sql, int setId, string path, string storeName, long size, int restore = 0)
        {
            sql.Execute("INSERT INTO [Catalog] (DateStamp, SetNameID, Extension, [File], [Restore], [Status], Attributes, [Filename], StoreMethod, " +
                "StoreName, LPathID, OrigSize, PrepSize, EncryptMethod, SubFolder, Patch, Plugin, ModifiedDate, BackupLocation, FileIndex) " +
                "VALUES (@p0, @p1, '001', @p2, @p3, 2, '', @p4, 0, @p5, 0, @p6, @p6, 1, '', 0, '', @p0, '', @p7)",
                DateTime.Today, setId, System.IO.Path.GetFileName(path), restore, path, storeName, size, path.LastIndexOf('\\'));
            return Convert.ToInt32(sql.Scalar("SELECT MAX(ID) FROM [Catalog]"));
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
