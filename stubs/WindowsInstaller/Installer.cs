// Stand-in for the Windows Installer automation object (ProgId "WindowsInstaller.Installer", msi.dll's COM
// interface), which exists only on Windows: the database, view and record members that callers use, over libmsi
// (package libmsi0 of msitools), which opens .msi files and runs the Windows Installer's SQL on them on Linux.
// Mono's CreateObject finds the class by its ProgId in the program's folder.
using System;
using System.Runtime.InteropServices;

namespace WindowsInstaller
{
    static class LibMsi
    {
        const string Msi = "libmsi.so.0";

        [DllImport(Msi)] public static extern IntPtr libmsi_database_new(string path, uint flags, string persist, IntPtr error);
        [DllImport(Msi)] public static extern IntPtr libmsi_query_new(IntPtr database, string query, IntPtr error);
        [DllImport(Msi)] public static extern bool libmsi_query_execute(IntPtr query, IntPtr record, IntPtr error);
        [DllImport(Msi)] public static extern IntPtr libmsi_query_fetch(IntPtr query, IntPtr error);
        [DllImport(Msi)] public static extern bool libmsi_query_close(IntPtr query, IntPtr error);
        [DllImport(Msi)] public static extern IntPtr libmsi_record_get_string(IntPtr record, uint field);
        [DllImport("libglib-2.0.so.0")] public static extern void g_free(IntPtr memory);
        [DllImport("libgobject-2.0.so.0")] public static extern void g_object_unref(IntPtr obj);

        public static IntPtr Check(IntPtr handle, string what)
        {
            if (handle == IntPtr.Zero) throw new COMException(what + " failed");
            return handle;
        }
    }

    [ProgId("WindowsInstaller.Installer")]
    public class Installer
    {
        /// <summary>OpenMode 0 (msiOpenDatabaseModeReadOnly) opens read-only, as libmsi's flag 1 does.</summary>
        public Database OpenDatabase(string DatabasePath, object OpenMode)
        {
            uint flags = Convert.ToInt32(OpenMode) == 0 ? 1u : 0u;
            return new Database(LibMsi.Check(LibMsi.libmsi_database_new(DatabasePath, flags, null, IntPtr.Zero), "OpenDatabase"));
        }
    }

    public class Database
    {
        readonly IntPtr m_Handle;

        internal Database(IntPtr handle) { m_Handle = handle; }

        ~Database() { LibMsi.g_object_unref(m_Handle); }

        public View OpenView(string Sql)
        {
            return new View(this, LibMsi.Check(LibMsi.libmsi_query_new(m_Handle, Sql, IntPtr.Zero), "OpenView"));
        }
    }

    public class View
    {
        readonly IntPtr m_Handle;
        readonly Database m_Database;

        internal View(Database database, IntPtr handle) { m_Database = database; m_Handle = handle; }

        ~View() { LibMsi.g_object_unref(m_Handle); }

        public void Execute()
        {
            if (!LibMsi.libmsi_query_execute(m_Handle, IntPtr.Zero, IntPtr.Zero)) throw new COMException("Execute failed");
        }

        /// <summary>The next record, or null after the last.</summary>
        public Record Fetch()
        {
            IntPtr record = LibMsi.libmsi_query_fetch(m_Handle, IntPtr.Zero);
            return record == IntPtr.Zero ? null : new Record(record);
        }

        public void Close()
        {
            LibMsi.libmsi_query_close(m_Handle, IntPtr.Zero);
        }
    }

    public class Record
    {
        readonly IntPtr m_Handle;

        internal Record(IntPtr handle) { m_Handle = handle; }

        ~Record() { LibMsi.g_object_unref(m_Handle); }

        /// <summary>The field's value as text (fields count from 1).</summary>
        public string StringData(int Field)
        {
            IntPtr text = LibMsi.libmsi_record_get_string(m_Handle, (uint)Field);
            if (text == IntPtr.Zero) return "";
            try { return Marshal.PtrToStringAnsi(text); }
            finally { LibMsi.g_free(text); }
        }
    }
}
