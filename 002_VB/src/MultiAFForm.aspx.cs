using System;
using System.Data;
using System.Drawing;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using System.Diagnostics;
using System.Text;

using ActiveFile;
using System.Data.OleDb;
using System.Data.Odbc;

namespace VB
{
	public class MultiAFForm : Page 
    {
        // Declare top level controls, "Panel1" in this case.
        protected virtual System.Web.UI.WebControls.Panel Panel1 { get; set;}

        // Declare the DataGrid
        protected virtual DataGrid DataGrid1 {get;set;}
        private void DataGrid1_SelectedIndexChanged(System.Object sender, System.EventArgs e)
        {
        }

        // Navigation links
        protected virtual System.Web.UI.WebControls.HyperLink HyperLink1 {get;set;}

        // General utility variables
        string sPath;
        string sRootpath = "uploadDir";
        string sLookupKey = "all";

        private System.Object designerPlaceholderDeclaration;

        public MultiAFForm()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.Init += new System.EventHandler(this.Page_Init);
        }

		[System.Diagnostics.DebuggerStepThrough()]private void  InitializeComponent()
		{
		}

        protected virtual System.Web.UI.WebControls.HyperLink Hlinkdir { get; set;}
		
		private void  Page_Init(object sender, System.EventArgs e) 
        {
			// CODEGEN: This method call is required by the Web Form Designer
			// Do not modify it using the code editor.
			InitializeComponent();
		}

    // This function is only used by the design-time sample test
    public System.Collections.ICollection CreateDataSource()
    {
      // Local variable declarations
      DataRow dr;
      DataTable dt;
      DataView dv;
      int i;

      // Create a sample data set using the ADL component
      ActiveFile.Directory MyDir = new Directory();
      dt = new DataTable();

      // Set the directory to "uploadDir" by retrieving the
      // absolute path using the MapPath() method.
      MyDir.Path = Server.MapPath("uploadDir");
      MyDir.GetDataSource("all","*");

      // Program Note: We just wish to display all of the
      //      filenames, their sizes, and their mime types
      //      so we ignore all other data returned.

      // Create String, Int, and String sample columns
      dt.Columns.Add(new DataColumn("File Name", typeof(string)));
      dt.Columns.Add(new DataColumn("File Size in bytes", typeof(int)));
      dt.Columns.Add(new DataColumn("MimeType", typeof(string)));

      // Copy all of the file information from the
      // MyDir object into the sample data set.
      for (i = 1; i <= MyDir.files.Count; i++)
      {
        // Create a row and add info including filename, size, and mime type
        // Filenames are guaranteed unique within a directory
        dr = dt.NewRow();
        dr[0] = MyDir.files[i].FileName;
         dr[1] = MyDir.files[i].Size;
		dr[2] = MyDir.files[i].MimeType;

        // Add the row to the Directory DataSet
        dt.Rows.Add(dr);
      }

      // Copy the Directory DataSet into a DataView
      dv = new DataView(dt);

      // Return the file information DataView back to the caller
      return dv;
    }

		// This method lists the desired directory items in a DataGrid1
		public void ListDirectory(string sListType)
		{
			// Local variables
      DataTable DT;
			DataView DV;
			int i;

			// Create a Directory object
      ActiveFile.Directory MyDir = new Directory();

			// Set the directory path to the current directory
			MyDir.Path = sPath;

			// Get the DataSource, hand off the listing type such as
			// all = directories and files or "dirs" = only directories
      DT = MyDir.GetDataSource(sListType, "*");

      // The data source only provides the item name, and it's type
      // so the following combination supplies easy access to the link
			DT.Columns.Add ("HLink");

			// Add hyperlinks to start the directory tree walk
			for (i = 0; i <= (DT.Rows.Count- 1); i++)
			{
				// Build the hyperlink to "next level down" using the filename and filetype
				DT.Rows[i]["HLink"] = DT.Rows[i]["FName"] + "::" + DT.Rows[i]["FType"];
			}

			// Are there any rows in the DataTable
			if (DT.Rows.Count != 0) {
				// Create, sort, and bind the collection

				// Create default data view and then sort rows by date, descending
				DV = DT.DefaultView;
				DV.Sort = "FDate DESC";

				// Register the DataSource and bind the collection
				DataGrid1.DataSource = DV;
				DataGrid1.DataBind();
				}

				else {
					// No rows were returned, turn off the data grid
					DataGrid1.Visible = false;
					}
				}

		// This method processes requests for directories and files
		private void ProcessAction(string sName, string sAction)
        {
          // Local Variable Declaration
          File MyFile;

          // If the user clicked on a file, then download it
          if (sAction.ToLower() == "file")
          {
            // Concat the filename with the current directory
            string sFilePath = Session["CurDir"] + "\\" + sName.ToString();

            // Only files below the session's own directory can be downloaded
            if (!IsInsideRoot(sFilePath))
            {
              sPath = (string)Session["CurDir"];
              ListDirectory("all");
              return;
            }

            // Download the file
            MyFile = new File();

            MyFile.Name = sFilePath;

            // Set the Response headers
            Response.Clear();

            // Download the file to the client, the optional params are left empty
            object oParam1 = null, oParam2 = null, oParam3 = null, oParam4 = null;
            MyFile.DownloadCLR(ref oParam1, ref oParam2, ref oParam3, ref oParam4);

            Response.End();
            MyFile = null;

            // Get and display the same directory
            ListDirectory("all");
          }

          else if (sAction.ToLower() == "directory")
          {
            // Modify the current directory to include the new directory
            string sNewDir = Session["CurDir"] + "\\" + sName.ToString() + "\\";
            if (IsInsideRoot(sNewDir))
            {
              Session["CurDir"] = sNewDir;
            }

            // Display the new directory
            sPath = (string)Session["CurDir"];
            ListDirectory("all");


          }
          else
          {
            if (sAction.ToLower() == "root")
            {
              // Get and display the root directory for the specific CurDir/user
              sPath = SessionRoot();
              Session["CurDir"] = sPath;
              System.IO.Directory.CreateDirectory(sPath);

            }

            else
            {
              // Just list the contents of the current working directory
              sPath = (string)Session["CurDir"];

            }
            ListDirectory("all");
          }
        }

        private void  Page_Load(object sender, System.EventArgs e) 
        {
          // Variable declaration
          string[] asParts;
          
          // Write out a BreadCrumb URL in case the user navigates to
          // an error page or another web site
          Session["ReturnPage"] = "MultiAFForm.aspx?action=" + sRootpath + "::root";

             // Get the "::" delimited action
              // The second part is the "action": root, directory, file for now
              asParts = Microsoft.VisualBasic.Strings.Split(Request.QueryString.Get("action"), "::", -1, Microsoft.VisualBasic.CompareMethod.Binary);

              // Check if the Session variables have been created and
             // start the demo if needed
              if (Session["CurDir"] == null)
              {
                // Set the directory: Server.Mappath() returns the absolute
                // pathname since the User VirtualRoot could be mapped anywhere.
                Session["Mydir"] = GeneratePassword(2);
                Session["CurDir"] = SessionRoot();
                System.IO.Directory.CreateDirectory((string)Session["CurDir"]);
              }

              // Default: The QueryString was empty so we wish to just list the current
              // working directory, we then return.
              if (String.IsNullOrEmpty(Request.QueryString.Get("action")))
              {
                // Insure response buffering is enabled for all conditions
                Response.Buffer = true;
                ProcessAction(String.Empty, string.Empty);
              } else if (Request.QueryString.Get("action")== "zip::root"){
              BuildZip();
              } else {
                // Process any other lists or actions that have been requested
                ProcessAction(asParts[0], asParts[1]);
              }
            }
            // Returns a sample generated Password
        public string GeneratePassword(int passwordLength)
        {
            char[] vowels ={'a','e','i','o','u' };
            char[] consonants = {'b', 'c', 'd', 'f', 'g', 'h', 'j', 'k', 'l', 'm', 'n','p', 'r', 's', 't', 'v'};
            char[] consonant_pairs = { 'c', 'd', 'f', 'g', 'l', 'm', 'n', 'p', 'r', 's', 't' };

            System.Security.Cryptography.RandomNumberGenerator random = System.Security.Cryptography.RandomNumberGenerator.Create();
            StringBuilder name = new StringBuilder();
            bool vowel_flag = false;

            for(int i = 0; i <= passwordLength; i++)
            {
                if (name.Length > 0 && vowel_flag == false && NextRandom(random, 100) < 10)
                {
                    name.Append(consonant_pairs[NextRandom(random, consonant_pairs.Length)],2);
                    i += 1;
                    vowel_flag = true;
                }
                else
                {
                    if (vowel_flag == false && NextRandom(random, 100) < 90)
                    {
                        name.Append(consonants[NextRandom(random, consonants.Length)]);
                        vowel_flag = true;
                    }
                    else
                    {
                        name.Append(vowels[NextRandom(random, vowels.Length)]);
                        vowel_flag = false;
                    }
                }
            }

            // Could be genious or lame programming, but works
            name.Length = (passwordLength);

            return name.ToString();
        }

        // Returns a random number from 0 up to, but not including, maxValue
        private static int NextRandom(System.Security.Cryptography.RandomNumberGenerator random, int maxValue)
        {
            byte[] buffer = new byte[4];
            random.GetBytes(buffer);
            return (int)(BitConverter.ToUInt32(buffer, 0) % (uint)maxValue);
        }

        // The session's own directory under the upload root
        private string SessionRoot()
        {
            return Server.MapPath(sRootpath) + "\\" + Session["Mydir"];
        }

        // Returns true if the path lies within the session's own directory under the upload root
        private bool IsInsideRoot(string sFullPath)
        {
            char cSep = System.IO.Path.DirectorySeparatorChar;
            string sRoot = System.IO.Path.GetFullPath(SessionRoot()).TrimEnd(cSep) + cSep;
            string sCandidate = System.IO.Path.GetFullPath(sFullPath).TrimEnd(cSep) + cSep;
            return sCandidate.StartsWith(sRoot, StringComparison.OrdinalIgnoreCase);
        }

        // This method builds a zip archive of the current directory
        private void BuildZip()
        {
            // Create the archive component
            Archive MyArchive = new Archive();

            // Create the archive unless it already exists
            if(System.IO.File.Exists(Session["CurDir"] + "\\myzip.zip") == false)
                MyArchive.CreateArchive((string)Session["CurDir"], Session["CurDir"] + "\\myzip.zip");

            Response.Redirect("MultiAFForm.aspx");

        }
    }
}
