namespace VB
{
  using System;
  using System.Data;
  using System.Data.OleDb;
  using Microsoft.VisualBasic;

  using ActiveFile; 
  
  public class UploadArchive : System.Web.UI.Page
    {

      // private fields
      string sBaseDir = "c:\\Briefcase";
      string sZipDir;

      private string sZipFile = "asft.zip";

      private System.Object designerPlaceholderDeclaration;

      public UploadArchive()
      {
        this.Load += new System.EventHandler(this.Page_Load);
      }

      private void  Page_Load(object sender, System.EventArgs e) {

            // Get the URL QueryString Action
            string sAction  = Strings.LCase(Request.QueryString["ACTION"]);

            // Select and perform the right action
            switch (sAction)
            {
                case "post":

                    // Process the file upload
                    UploadToArchive();
                    break;
            }
            Response.Redirect("AFArchive.aspx");
        }

      // This method uploads the posted file and adds it to the
      // user's zip archive
      private void UploadToArchive()
      {

        // Local variable declaration
        Archive MyArchive;
        Post MyPost;
        string TempFilename;
        string Uid;
        Directory Mydir;

        // Create the component instances
        Mydir = new Directory();
        MyPost = new Post();
        MyArchive = new Archive();

        Uid = User.Identity.Name;
        // Check if the user name contains a domain \ and remove the domain
        // or else we could not create a directory based on the username.
        if (Strings.InStr(Uid, "\\") == 0)
        {
          sZipDir = sBaseDir + "\\" + Uid;
        }
        else
        {
          // Replace the domain\ and extract the name.
          sZipDir = sBaseDir + "\\" + Strings.Mid(Uid, Strings.InStr(Uid, "\\") + 1);
        }

        sZipFile = sZipDir + "\\" + sZipFile;

        Mydir.Path = sZipDir;

        // The "File" form input can be saved to any directory specified in the
        // MyTempDir.Path property. If necessary the "Post" component will
        // create the directory before saving the file.
        // NOTE: Make sure to give the directory and filename a semi-random name!
        //       Default behavior overwrites same name files, "by Design"
        string sUploadPath = Mydir.Path;
        int iUploadMode = (int)Post.AF_UPLOAD_TYPE.AF_UPLOAD_MAKEVERSIONS;
        bool bFirstOption = false;
        MyPost.Upload(ref sUploadPath, ref iUploadMode, ref bFirstOption);
        Mydir.Path = sUploadPath;
        TempFilename = sZipDir + "\\" + MyPost.FormInputsCLR["FILE"].File.FileName;
        MyPost = null;

        string sTempDir = "c:\\briefcase\\temp";
        MyArchive.TempDirectory = MyArchive.CreateTempDir(ref sTempDir);
        bFirstOption = false;
        bool bSecondOption = false;
        try
        {
          MyArchive.AddCLR(ref sZipFile, ref TempFilename, ref bFirstOption, ref bSecondOption, 6, false);
        }
        finally
        {
          MyArchive.CloseArchive();
        }
      }

      // This method demonstrates how to download an image file from the MS Access DB
      // and display it
      private void DownloadFromDB()
      {
        // Local variable declaration
        OleDbConnection objConnection;
        OleDbCommand cmd;
        OleDbDataReader objReader;
        File MyFile;

        // IMPORTANT: Modify the server path to match either your web server root or
        //            the absolute path. The archive.mdb should reside within the /demo/vb
        //            directory.
        objConnection = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source='" + Server.MapPath("archive.mdb") + "';User Id=admin;Password=;");
        cmd = new OleDbCommand("SELECT BLOB FROM ARCHIVE where ID=1 ", objConnection);

        MyFile = new File();

        // Open the connection and execute the reader
        objConnection.Open();
        objReader = cmd.ExecuteReader(CommandBehavior.SequentialAccess);

        // Read the OLE object's value from the database into a True file on disk
        object oTempDir = "C:\\briefcase\\TEMP";
        MyFile.CreateTemp(ref oTempDir);
        MyFile.ExportCLR(ref objReader);

        // Force the Save As (download file) dialog box on the client
        Response.AddHeader("Content-Disposition", "inline; filename=download.jpg");

        object oParam1 = null, oParam2 = null, oParam3 = null, oParam4 = null;
        MyFile.DownloadCLR(ref oParam1, ref oParam2, ref oParam3, ref oParam4);


        // Delete the temporary file
        MyFile.Delete();
        MyFile = null;

        // Close the connection
        objReader.Close();
        objConnection.Close();
      }


        #region Web Form Designer generated code
        override protected void  OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }
        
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
