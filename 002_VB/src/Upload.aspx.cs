namespace VB
{
  using System;
  using System.Web;

  using ActiveFile;

    public class Upload : System.Web.UI.Page 
    {
        private System.Object designerPlaceholderDeclaration;

        public Upload()
        {
          this.Load += new System.EventHandler(this.Page_Load);
          this.Init += new System.EventHandler(this.Page_Init);
        }

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent() {
        }

        private void  Page_Init(object sender, System.EventArgs e) {
          // CODEGEN: This method call is required by the Web Form Designer
          // Do not modify it using the code editor.
          InitializeComponent();
        }

        private void  Page_Load(object sender, System.EventArgs e) 
        {
          // Create required components
          Post MyPost;
          Directory MyTempDir;
          string sDir;

          // Create the component instances
          MyTempDir = new Directory();
          MyPost = new Post();

          // Save the file to the current directory
      sDir = (string) Session["CurDir"];
          MyTempDir.Path = sDir;

          // Optional: Set limits on the total file length, default = -1 (unlimited)
          MyPost.MaxTotalFileSize = -1;

          // The "File" form input can be saved to any directory specified in the
          // MyTempDir.Path property. If necessary, the "Post" component will
          // create the directory before saving the file.
          // NOTE: Make sure the directory is writeable!
          try
          {
            string sUploadPath = MyTempDir.Path;
            int iUploadMode = (int)Post.AF_UPLOAD_TYPE.AF_UPLOAD_MAKEVERSIONS;
            bool bCheckMacBinary = false;
            MyPost.Upload(ref sUploadPath, ref iUploadMode, ref bCheckMacBinary);
            MyTempDir.Path = sUploadPath;

            // Redirect back to the return page
            Response.Redirect((string) Session["ReturnPage"], false);
          }
          catch (Exception ex)
          {
            Response.Write(ex.Message);
          }
        }
    }
}
