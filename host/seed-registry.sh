#!/usr/bin/env bash
# Seeds the host data that Windows keeps under HKEY_CLASSES_ROOT (each extension's
# "Content Type" and its file class with the type's description) into Mono's registry store,
# and the counter that Directory.CreateTempCLR numbers its temp folders with (kept once set).
set -e
csharp -e '
foreach (var t in new[] {
    ".txt|text/plain|txtfile|Text Document", ".htm|text/html|htmlfile|HTML Document",
    ".jpg|image/jpeg|jpegfile|JPEG Image", ".gif|image/gif|giffile|GIF Image",
    ".zip|application/zip|zipfile|Compressed (zipped) Folder", ".pdf|application/pdf|pdffile|PDF Document" }) {
    var p = t.Split((char)124);
    var ext = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(p[0]);
    ext.SetValue("", p[2]); ext.SetValue("Content Type", p[1]); ext.Close();
    var cls = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(p[2]);
    cls.SetValue("", p[3]); cls.Close();
}
var counter = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("JalvoVik");
if (counter.GetValue("TempDir") == null) counter.SetValue("TempDir", 1);
counter.Close();'
