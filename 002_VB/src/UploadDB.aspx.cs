namespace VB
{
  using System;
  using System.Data;
  using System.Data.OleDb;

  using ActiveFile;
  using Microsoft.VisualBasic;

  public partial class UploadDB : System.Web.UI.Page 
  {
    private System.Object designerPlaceholderDeclaration;

    public UploadDB()
    {
        this.Init += new System.EventHandler(this.Page_Init);
        this.Load += new System.EventHandler(this.Page_Load);
    }

    private void  Page_Init(object sender, System.EventArgs e) {
            //CODEGEN: This method call is required by the Web Form Designer
            //Do not modify it using the code editor.
            InitializeComponent();
        }
    private void DownloadFromDB(string sFilename)
      {
        // Local variable declaration
        OleDbConnection objConnection;
        OleDbCommand cmd;
        OleDbDataReader objReader;
        File MyFile;

        // The temporary file must stay within the temp directory
        string sTempRoot = "c:\\briefcase\\temp\\";
        if (!System.IO.Path.GetFullPath(sTempRoot + sFilename).StartsWith(sTempRoot, StringComparison.OrdinalIgnoreCase))
        {
          return;
        }

        // IMPORTANT: Modify the server path to match either your web server root or
        //            the absolute path. The archive.mdb should reside within the /demo/vb
        //            directory.
        objConnection = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source='" + Server.MapPath("archive.mdb") + "';User Id=admin;Password=;");
        cmd = new OleDbCommand("SELECT BLOB FROM ARCHIVE where filename = ?", objConnection);
        cmd.Parameters.AddWithValue("filename", (object)sFilename ?? String.Empty);

        MyFile = new File();

        // Open the connection and execute the reader
        objConnection.Open();
        try
        {
          objReader = cmd.ExecuteReader(CommandBehavior.SequentialAccess);

          // Read the OLE object's value from the database into a True file on disk
          MyFile.Name = "c:\\briefcase\\temp\\" + sFilename;
          MyFile.ExportCLR(ref objReader);

          // Force the Save As (download file) dialog box on the client
          Response.AddHeader("Content-Disposition", "inline; filename=" + sFilename);

          object oParam1 = null, oParam2 = null, oParam3 = null, oParam4 = null;
          MyFile.DownloadCLR(ref oParam1, ref oParam2, ref oParam3, ref oParam4);
        }
        finally
        {
          // Delete the temporary file
          if (MyFile.Exists) MyFile.Delete();

          // Close the connection
          objConnection.Close();
        }
        MyFile = null;
      }

    // This method receives the posted FILE into the temporary directory and
    // stores its name and contents in the MS Access DB
    private void UploadToDB()
      {
        // Local variable declaration
        OleDbConnection objConnection;
        OleDbCommand cmd;
        Post MyPost;
        File MyFile;

        // Save the posted file in the temporary directory that DownloadFromDB reads
        MyPost = new Post();
        string sUploadPath = "c:\\briefcase\\temp\\";
        int iUploadMode = (int)Post.AF_UPLOAD_TYPE.AF_UPLOAD_MAKEVERSIONS;
        bool bCheckMacBinary = false;
        MyPost.Upload(ref sUploadPath, ref iUploadMode, ref bCheckMacBinary);
        MyFile = MyPost.FormInputsCLR["FILE"].File;

        objConnection = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source='" + Server.MapPath("archive.mdb") + "';User Id=admin;Password=;");
        cmd = new OleDbCommand("INSERT INTO ARCHIVE (filename, BLOB) VALUES (?, ?)", objConnection);
        cmd.Parameters.AddWithValue("filename", MyFile.FileName);
        cmd.Parameters.AddWithValue("BLOB", System.IO.File.ReadAllBytes(MyFile.Name));

        // Open the connection and insert the row
        objConnection.Open();
        cmd.ExecuteNonQuery();
        objConnection.Close();

        // Delete the temporary file
        MyFile.Delete();
        MyFile = null;
      }

      private void Page_Load(object sender, System.EventArgs e)
      {
        string Action = Strings.UCase(Request.QueryString["ACTION"]);
        string filename = Request.QueryString["FILE"];

        switch (Action)
        {
          case "POST":
            UploadToDB();
            break;

          case "BLOB":
            DownloadFromDB(filename);
            break;

          default:

            // Do nothing, no action to take place
            break;
        }
        Response.Redirect("AFDBase.aspx");
      }
    #region Web Form Designer generated code
    /// <summary>
    ///		Required method for Designer support - do not modify
    ///		the contents of this method with the code editor.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent() {

        

    }
    #endregion
}
}
