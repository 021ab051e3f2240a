/*
 * Hosts a sequence of samples, each holding one or more sample runs, in a banded grid whose rows
 * are all runs flattened by curSequence.getCollectedSampleRunList(). On load it builds the grid
 * columns, then either creates a new sequence in an empty folder or deserializes
 * sequence_structure.bin from an existing one. curSequence and curSampleRunList are the state
 * every handler reads. The Edit handlers change the sample and run lists, rename or shift the .sru
 * files on disk, serialize the sequence and rebind the grid, detaching the data source first.
 * Start runs curSequence.StartToRun on a worker thread, and saving, closing and opening standalone
 * runs refuse while that thread is set.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using System.Runtime.Serialization.Formatters.Binary;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.Utils;
using DevExpress.XtraBars;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraGrid.Views.BandedGrid;

namespace Practice
{
	public class SequenceForm : System.Windows.Forms.Form
	{
		#region member bool
		/// <summary>
		/// Owning main window. Its language setting picks every caption and message here, and its
		/// textBase and deviceList are read when titling the form and before starting acquisition.
		/// It must be assigned before Load runs, since Load reads mainForm.language.
		/// </summary>
		public MainForm mainForm							= null;
		/// <summary>
		/// Set when Start launches the sequence thread. While it is true, Start only reports that
		/// something is already running.
		/// </summary>
		public bool deviceIsRunning							= false;

		public enum enum_OpenOrNew { Open , New};
		/// <summary>
		/// Chooses whether NewFile_Sequence or OpenFile_Sequence runs at the end of Load; defaults
		/// to New.
		/// </summary>
		public enum_OpenOrNew openOrNew						= enum_OpenOrNew.New;
		/// <summary>
		/// Raised when creating or opening is cancelled, refused or fails to load. The form does
		/// not close itself in those cases, so this flag is how the outcome is reported.
		/// </summary>
		public bool askedToBeDisposed						= false;

		//indicating the file is modified or not
		private bool memberModified							= false;

		/// <summary>
		/// Guards SequenceForm_Load so the grid setup and the new/open prompt happen only once,
		/// even if Load fires again.
		/// </summary>
		public bool loaded									= false;

		#endregion  ///////////////////

		#region window field

		/// <summary>
		/// Relative widths of the five grid columns, which sum to about 1.0. Each column gets grid
		/// width × its ratio × Ratio_AllColumn.
		/// </summary>
		private float ratio_SampleName						= (float)0.1;
		private float ratio_RunTime_Sample					= (float)0.1;
		private float ratio_OpenSampleRun					= (float)0.2;
		private float ratio_SampleRumINF					= (float)0.2;
		private float ratio_SampleRum_Image					= (float)0.4;

		#endregion 


		#region Refresh DataSource  delegate
				/// <summary>
				/// Parameterless signature that GridControl_RefreshDataSource fits.
				/// </summary>
				public delegate void GridControl_RefreshDataSource_Delegate();
				public GridControl_RefreshDataSource_Delegate gridControl_RefreshDataSource_Delegate = null;
		#endregion

		#region Control buttons update  delegate

			/// <summary>
			/// Delegate for repainting the single row that shows a given run. Load points it at
			/// GridControl_Sequence_InvalidateRow, so it can be passed to this form's BeginInvoke
			/// or Invoke.
			/// </summary>
			public delegate void GridControl_Sequence_InvalidateRow_Delegate(SampleRun sampleRun);
			public GridControl_Sequence_InvalidateRow_Delegate gridControl_Sequence_InvalidateRow_Delegate = null;
			/// <summary>
			/// Delegate for showing or disposing a run's window. Load binds it to
			/// OpenOrCloseSampleRunForm, and the mouse handler and the standalone run handlers post
			/// it through BeginInvoke.
			/// </summary>
			public delegate void OpenOrCloseSampleRunForm_Delegate(SampleRun sampleRun , bool toOpen);
			public OpenOrCloseSampleRunForm_Delegate openOrCloseSampleRunForm_Delegate = null;


		#endregion /////////////////
		private DevExpress.XtraBars.BarDockControl barDockControlTop;
		private DevExpress.XtraBars.BarDockControl barDockControlBottom;
		private DevExpress.XtraBars.BarDockControl barDockControlLeft;
		private DevExpress.XtraBars.BarDockControl barDockControlRight;
		private DevExpress.XtraBars.Bar bar1;
		private DevExpress.XtraBars.BarSubItem File_barSubItem;
		private DevExpress.XtraBars.BarSubItem OpenFile;
		private DevExpress.XtraBars.BarButtonItem Save;
		private DevExpress.XtraBars.BarButtonItem SaveAs;
		private DevExpress.XtraBars.BarSubItem Edit_barSubItem;
		private DevExpress.XtraBars.BarSubItem Acquisition_barSubItem;
		private DevExpress.XtraBars.BarButtonItem Start;
		private DevExpress.XtraBars.BarButtonItem Stop;
		private DevExpress.XtraBars.BarSubItem OpenNewFile;
		private DevExpress.XtraBars.BarButtonItem OpenFile_SampleRun;
		public DevExpress.XtraGrid.GridControl gridControl_Sequence;
		public DevExpress.XtraGrid.Views.BandedGrid.BandedGridView bandedGridView_Sequence;
		private DevExpress.XtraBars.BarButtonItem NewFile_SampleRun;
		private DevExpress.XtraGrid.Views.BandedGrid.GridBand gridBand1;
		private DevExpress.XtraBars.BarButtonItem Insert_Sample;
		private DevExpress.XtraBars.BarButtonItem Insert_SampleRun;
		private DevExpress.XtraBars.BarButtonItem Delete_Sample;
		private DevExpress.XtraBars.BarButtonItem Delete_SampleRun;
		private DevExpress.XtraBars.BarButtonItem Copy;
		private DevExpress.XtraBars.BarManager bm;
		private DevExpress.XtraBars.Bar bar2;
		private DevExpress.XtraBars.BarStaticItem Status_barStaticItem;
		private DevExpress.XtraBars.BarEditItem progressbarControl_barEditItem;
		private DevExpress.XtraEditors.Repository.RepositoryItemProgressBar repositoryItemProgressBar1;
		private DevExpress.XtraBars.BarButtonItem Add_Sample;
		private DevExpress.XtraBars.BarButtonItem Add_SampleRun;
		private DevExpress.XtraBars.BarSubItem Help_barSubItem;
		private DevExpress.XtraBars.BarButtonItem AboutPractice;
		private DevExpress.XtraBars.BarButtonItem SequenceConfigurations_barButtonItem;




		#region process

		/// <summary>
		/// Dialog that supplies the sample count, runs per sample and run time to NewFile_Sequence.
		/// It stays in this field after it closes.
		/// </summary>
		public SetNewSequenceForm setNewSequenceForm=null;
		/// <summary>
		/// Windows Beep function from Kernel32, taking a frequency in hertz and a duration in
		/// milliseconds.
		/// </summary>
		[System.Runtime.InteropServices.DllImport("Kernel32.dll", CharSet=System.Runtime.InteropServices.CharSet.Auto)]
		public static extern bool Beep(int Freq,int Duration);
		#endregion 

		private System.ComponentModel.Container components = null;

		/// <summary>
		/// Leaves mainForm null, so mainForm has to be assigned before the form is shown.
		/// </summary>
		public SequenceForm()
		{
			InitializeComponent();
		}
		/// <summary>
		/// Stores the owner and the new/open choice that Load acts on.
		/// </summary>
		public SequenceForm(MainForm mainForm , enum_OpenOrNew openOrNew)
		{
			InitializeComponent();
			this.mainForm = mainForm;
			this.openOrNew = openOrNew;
		}
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Managed components are released only on an explicit dispose, not from a finalizer
			// pass.
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(SequenceForm));
            this.bm = new DevExpress.XtraBars.BarManager();
            this.bar1 = new DevExpress.XtraBars.Bar();
            this.File_barSubItem = new DevExpress.XtraBars.BarSubItem();
            this.OpenNewFile = new DevExpress.XtraBars.BarSubItem();
            this.NewFile_SampleRun = new DevExpress.XtraBars.BarButtonItem();
            this.OpenFile = new DevExpress.XtraBars.BarSubItem();
            this.OpenFile_SampleRun = new DevExpress.XtraBars.BarButtonItem();
            this.Save = new DevExpress.XtraBars.BarButtonItem();
            this.SaveAs = new DevExpress.XtraBars.BarButtonItem();
            this.Edit_barSubItem = new DevExpress.XtraBars.BarSubItem();
            this.Copy = new DevExpress.XtraBars.BarButtonItem();
            this.Add_Sample = new DevExpress.XtraBars.BarButtonItem();
            this.Add_SampleRun = new DevExpress.XtraBars.BarButtonItem();
            this.Insert_Sample = new DevExpress.XtraBars.BarButtonItem();
            this.Insert_SampleRun = new DevExpress.XtraBars.BarButtonItem();
            this.Delete_Sample = new DevExpress.XtraBars.BarButtonItem();
            this.Delete_SampleRun = new DevExpress.XtraBars.BarButtonItem();
            this.Acquisition_barSubItem = new DevExpress.XtraBars.BarSubItem();
            this.Start = new DevExpress.XtraBars.BarButtonItem();
            this.Stop = new DevExpress.XtraBars.BarButtonItem();
            this.SequenceConfigurations_barButtonItem = new DevExpress.XtraBars.BarButtonItem();
            this.Help_barSubItem = new DevExpress.XtraBars.BarSubItem();
            this.AboutPractice = new DevExpress.XtraBars.BarButtonItem();
            this.bar2 = new DevExpress.XtraBars.Bar();
            this.Status_barStaticItem = new DevExpress.XtraBars.BarStaticItem();
            this.progressbarControl_barEditItem = new DevExpress.XtraBars.BarEditItem();
            this.repositoryItemProgressBar1 = new DevExpress.XtraEditors.Repository.RepositoryItemProgressBar();
            this.barDockControlTop = new DevExpress.XtraBars.BarDockControl();
            this.barDockControlBottom = new DevExpress.XtraBars.BarDockControl();
            this.barDockControlLeft = new DevExpress.XtraBars.BarDockControl();
            this.barDockControlRight = new DevExpress.XtraBars.BarDockControl();
            this.gridControl_Sequence = new DevExpress.XtraGrid.GridControl();
            this.bandedGridView_Sequence = new DevExpress.XtraGrid.Views.BandedGrid.BandedGridView();
            this.gridBand1 = new DevExpress.XtraGrid.Views.BandedGrid.GridBand();
            ((System.ComponentModel.ISupportInitialize)(this.bm)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.repositoryItemProgressBar1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridControl_Sequence)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.bandedGridView_Sequence)).BeginInit();
            this.SuspendLayout();
            // 
            // bm
            // 
            this.bm.Bars.AddRange(new DevExpress.XtraBars.Bar[] {
            this.bar1,
            this.bar2});
            this.bm.DockControls.Add(this.barDockControlTop);
            this.bm.DockControls.Add(this.barDockControlBottom);
            this.bm.DockControls.Add(this.barDockControlLeft);
            this.bm.DockControls.Add(this.barDockControlRight);
            this.bm.Form = this;
            this.bm.Items.AddRange(new DevExpress.XtraBars.BarItem[] {
            this.File_barSubItem,
            this.NewFile_SampleRun,
            this.OpenFile,
            this.Save,
            this.SaveAs,
            this.Edit_barSubItem,
            this.Acquisition_barSubItem,
            this.Start,
            this.Stop,
            this.OpenNewFile,
            this.OpenFile_SampleRun,
            this.Insert_Sample,
            this.Insert_SampleRun,
            this.Delete_Sample,
            this.Delete_SampleRun,
            this.Copy,
            this.Status_barStaticItem,
            this.progressbarControl_barEditItem,
            this.Add_Sample,
            this.Add_SampleRun,
            this.Help_barSubItem,
            this.AboutPractice,
            this.SequenceConfigurations_barButtonItem});
            this.bm.MainMenu = this.bar1;
            this.bm.MaxItemId = 31;
            this.bm.RepositoryItems.AddRange(new DevExpress.XtraEditors.Repository.RepositoryItem[] {
            this.repositoryItemProgressBar1});
            this.bm.StatusBar = this.bar2;
            // 
            // bar1
            // 
            this.bar1.Appearance.Font = new System.Drawing.Font("Tahoma", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.bar1.Appearance.Options.UseFont = true;
            this.bar1.BarName = "Custom 1";
            this.bar1.DockCol = 0;
            this.bar1.DockRow = 0;
            this.bar1.DockStyle = DevExpress.XtraBars.BarDockStyle.Top;
            this.bar1.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
            new DevExpress.XtraBars.LinkPersistInfo(this.File_barSubItem),
            new DevExpress.XtraBars.LinkPersistInfo(this.Edit_barSubItem),
            new DevExpress.XtraBars.LinkPersistInfo(this.Acquisition_barSubItem),
            new DevExpress.XtraBars.LinkPersistInfo(this.SequenceConfigurations_barButtonItem),
            new DevExpress.XtraBars.LinkPersistInfo(this.Help_barSubItem)});
            this.bar1.OptionsBar.MultiLine = true;
            this.bar1.OptionsBar.UseWholeRow = true;
            this.bar1.Text = "Custom 1";
            // 
            // File_barSubItem
            // 
            this.File_barSubItem.Caption = "檔案";
            this.File_barSubItem.Id = 0;
            this.File_barSubItem.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
            new DevExpress.XtraBars.LinkPersistInfo(this.OpenNewFile),
            new DevExpress.XtraBars.LinkPersistInfo(this.OpenFile),
            new DevExpress.XtraBars.LinkPersistInfo(this.Save),
            new DevExpress.XtraBars.LinkPersistInfo(this.SaveAs)});
            this.File_barSubItem.Name = "File_barSubItem";
            // 
            // OpenNewFile
            // 
            this.OpenNewFile.Caption = "新增";
            this.OpenNewFile.Id = 10;
            this.OpenNewFile.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
            new DevExpress.XtraBars.LinkPersistInfo(this.NewFile_SampleRun)});
            this.OpenNewFile.Name = "OpenNewFile";
            this.OpenNewFile.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.OpenNewFile.UseOwnFont = true;
            this.OpenNewFile.Visibility = DevExpress.XtraBars.BarItemVisibility.Never;
            // 
            // NewFile_SampleRun
            // 
            this.NewFile_SampleRun.Caption = "樣品測試";
            this.NewFile_SampleRun.Id = 1;
            this.NewFile_SampleRun.Name = "NewFile_SampleRun";
            this.NewFile_SampleRun.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.NewFile_SampleRun.UseOwnFont = true;
            this.NewFile_SampleRun.Visibility = DevExpress.XtraBars.BarItemVisibility.Never;
            this.NewFile_SampleRun.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.NewFile_SampleRun_ItemClick);
            // 
            // OpenFile
            // 
            this.OpenFile.Caption = "開啟";
            this.OpenFile.Id = 2;
            this.OpenFile.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
            new DevExpress.XtraBars.LinkPersistInfo(this.OpenFile_SampleRun)});
            this.OpenFile.Name = "OpenFile";
            this.OpenFile.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.OpenFile.UseOwnFont = true;
            this.OpenFile.Visibility = DevExpress.XtraBars.BarItemVisibility.Never;
            // 
            // OpenFile_SampleRun
            // 
            this.OpenFile_SampleRun.Caption = "樣品測試";
            this.OpenFile_SampleRun.Id = 13;
            this.OpenFile_SampleRun.Name = "OpenFile_SampleRun";
            this.OpenFile_SampleRun.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.OpenFile_SampleRun.UseOwnFont = true;
            this.OpenFile_SampleRun.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.OpenFile_SampleRun_ItemClick);
            // 
            // Save
            // 
            this.Save.Caption = "儲存";
            this.Save.Id = 3;
            this.Save.Name = "Save";
            this.Save.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Save.UseOwnFont = true;
            this.Save.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.Save_ItemClick);
            // 
            // SaveAs
            // 
            this.SaveAs.Caption = "另存";
            this.SaveAs.Id = 4;
            this.SaveAs.Name = "SaveAs";
            this.SaveAs.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.SaveAs.UseOwnFont = true;
            this.SaveAs.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.SaveAs_ItemClick);
            // 
            // Edit_barSubItem
            // 
            this.Edit_barSubItem.Caption = "編輯";
            this.Edit_barSubItem.Id = 5;
            this.Edit_barSubItem.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
            new DevExpress.XtraBars.LinkPersistInfo(this.Copy),
            new DevExpress.XtraBars.LinkPersistInfo(this.Add_Sample),
            new DevExpress.XtraBars.LinkPersistInfo(this.Add_SampleRun),
            new DevExpress.XtraBars.LinkPersistInfo(this.Insert_Sample),
            new DevExpress.XtraBars.LinkPersistInfo(this.Insert_SampleRun),
            new DevExpress.XtraBars.LinkPersistInfo(this.Delete_Sample),
            new DevExpress.XtraBars.LinkPersistInfo(this.Delete_SampleRun)});
            this.Edit_barSubItem.Name = "Edit_barSubItem";
            // 
            // Copy
            // 
            this.Copy.Caption = "複製";
            this.Copy.Id = 18;
            this.Copy.Name = "Copy";
            this.Copy.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Copy.UseOwnFont = true;
            this.Copy.Visibility = DevExpress.XtraBars.BarItemVisibility.Never;
            // 
            // Add_Sample
            // 
            this.Add_Sample.Caption = "新增樣品";
            this.Add_Sample.Id = 25;
            this.Add_Sample.Name = "Add_Sample";
            this.Add_Sample.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Add_Sample.UseOwnFont = true;
            this.Add_Sample.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.Add_Sample_ItemClick);
            // 
            // Add_SampleRun
            // 
            this.Add_SampleRun.Caption = "新增樣品測試";
            this.Add_SampleRun.Id = 26;
            this.Add_SampleRun.Name = "Add_SampleRun";
            this.Add_SampleRun.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Add_SampleRun.UseOwnFont = true;
            this.Add_SampleRun.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.Add_SampleRun_ItemClick);
            // 
            // Insert_Sample
            // 
            this.Insert_Sample.Caption = "插入樣品";
            this.Insert_Sample.Id = 14;
            this.Insert_Sample.Name = "Insert_Sample";
            this.Insert_Sample.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Insert_Sample.UseOwnFont = true;
            this.Insert_Sample.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.Insert_Sample_ItemClick);
            // 
            // Insert_SampleRun
            // 
            this.Insert_SampleRun.Caption = "插入樣品測試";
            this.Insert_SampleRun.Id = 15;
            this.Insert_SampleRun.Name = "Insert_SampleRun";
            this.Insert_SampleRun.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Insert_SampleRun.UseOwnFont = true;
            this.Insert_SampleRun.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.Insert_SampleRun_ItemClick);
            // 
            // Delete_Sample
            // 
            this.Delete_Sample.Caption = "移除樣品";
            this.Delete_Sample.Id = 16;
            this.Delete_Sample.Name = "Delete_Sample";
            this.Delete_Sample.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Delete_Sample.UseOwnFont = true;
            this.Delete_Sample.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.Delete_Sample_ItemClick);
            // 
            // Delete_SampleRun
            // 
            this.Delete_SampleRun.Caption = "移除樣品測試";
            this.Delete_SampleRun.Id = 17;
            this.Delete_SampleRun.Name = "Delete_SampleRun";
            this.Delete_SampleRun.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Delete_SampleRun.UseOwnFont = true;
            this.Delete_SampleRun.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.Delete_SampleRun_ItemClick);
            // 
            // Acquisition_barSubItem
            // 
            this.Acquisition_barSubItem.Caption = "進行";
            this.Acquisition_barSubItem.Id = 7;
            this.Acquisition_barSubItem.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
            new DevExpress.XtraBars.LinkPersistInfo(this.Start),
            new DevExpress.XtraBars.LinkPersistInfo(this.Stop)});
            this.Acquisition_barSubItem.Name = "Acquisition_barSubItem";
            // 
            // Start
            // 
            this.Start.Caption = "進行現在的樣品序列";
            this.Start.Id = 8;
            this.Start.Name = "Start";
            this.Start.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Start.UseOwnFont = true;
            this.Start.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.Start_ItemClick);
            // 
            // Stop
            // 
            this.Stop.Caption = "停止現在的樣品序列";
            this.Stop.Id = 9;
            this.Stop.Name = "Stop";
            this.Stop.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Stop.UseOwnFont = true;
            this.Stop.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.Stop_ItemClick);
            // 
            // SequenceConfigurations_barButtonItem
            // 
            this.SequenceConfigurations_barButtonItem.Caption = "組態設定";
            this.SequenceConfigurations_barButtonItem.Id = 29;
            this.SequenceConfigurations_barButtonItem.Name = "SequenceConfigurations_barButtonItem";
            this.SequenceConfigurations_barButtonItem.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.SequenceConfigurations_barButtonItem_ItemClick);
            // 
            // Help_barSubItem
            // 
            this.Help_barSubItem.Caption = "幫助";
            this.Help_barSubItem.Id = 27;
            this.Help_barSubItem.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
            new DevExpress.XtraBars.LinkPersistInfo(this.AboutPractice)});
            this.Help_barSubItem.Name = "Help_barSubItem";
            // 
            // AboutPractice
            // 
            this.AboutPractice.Caption = "關於 Practice";
            this.AboutPractice.Id = 28;
            this.AboutPractice.Name = "AboutPractice";
            this.AboutPractice.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.AboutPractice.UseOwnFont = true;
            this.AboutPractice.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.AboutPractice_ItemClick_1);
            // 
            // bar2
            // 
            this.bar2.BarName = "Custom 2";
            this.bar2.CanDockStyle = DevExpress.XtraBars.BarCanDockStyle.Bottom;
            this.bar2.DockCol = 0;
            this.bar2.DockRow = 0;
            this.bar2.DockStyle = DevExpress.XtraBars.BarDockStyle.Bottom;
            this.bar2.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
            new DevExpress.XtraBars.LinkPersistInfo(this.Status_barStaticItem),
            new DevExpress.XtraBars.LinkPersistInfo(DevExpress.XtraBars.BarLinkUserDefines.Width, this.progressbarControl_barEditItem, "", false, true, true, 102)});
            this.bar2.OptionsBar.AllowQuickCustomization = false;
            this.bar2.OptionsBar.DrawDragBorder = false;
            this.bar2.OptionsBar.UseWholeRow = true;
            this.bar2.Text = "Custom 2";
            // 
            // Status_barStaticItem
            // 
            this.Status_barStaticItem.Caption = "Status ";
            this.Status_barStaticItem.Id = 21;
            this.Status_barStaticItem.Name = "Status_barStaticItem";
            this.Status_barStaticItem.TextAlignment = System.Drawing.StringAlignment.Near;
            // 
            // progressbarControl_barEditItem
            // 
            this.progressbarControl_barEditItem.Caption = "progressbar";
            this.progressbarControl_barEditItem.Edit = this.repositoryItemProgressBar1;
            this.progressbarControl_barEditItem.Id = 22;
            this.progressbarControl_barEditItem.Name = "progressbarControl_barEditItem";
            // 
            // repositoryItemProgressBar1
            // 
            this.repositoryItemProgressBar1.Name = "repositoryItemProgressBar1";
            // 
            // gridControl_Sequence
            // 
            // 
            // 
            // 
            this.gridControl_Sequence.EmbeddedNavigator.Name = "";
            this.gridControl_Sequence.Location = new System.Drawing.Point(100, 100);
            this.gridControl_Sequence.MainView = this.bandedGridView_Sequence;
            this.gridControl_Sequence.Name = "gridControl_Sequence";
            this.gridControl_Sequence.Size = new System.Drawing.Size(400, 250);
            this.gridControl_Sequence.Styles.AddReplace("Row", new DevExpress.Utils.ViewStyleEx("Row", "Grid", new System.Drawing.Font("PMingLiU", 15F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136))), DevExpress.Utils.StyleOptions.StyleEnabled, System.Drawing.SystemColors.Window, System.Drawing.SystemColors.WindowText, System.Drawing.Color.Empty, System.Drawing.Drawing2D.LinearGradientMode.Horizontal));
            this.gridControl_Sequence.Styles.AddReplace("SelectedRow", new DevExpress.Utils.ViewStyleEx("SelectedRow", "Grid", new System.Drawing.Font("PMingLiU", 15F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136))), ((DevExpress.Utils.StyleOptions)((((((DevExpress.Utils.StyleOptions.StyleEnabled | DevExpress.Utils.StyleOptions.UseBackColor) 
            | DevExpress.Utils.StyleOptions.UseDrawFocusRect) 
            | DevExpress.Utils.StyleOptions.UseFont) 
            | DevExpress.Utils.StyleOptions.UseForeColor) 
            | DevExpress.Utils.StyleOptions.UseImage))), System.Drawing.SystemColors.Highlight, System.Drawing.SystemColors.HighlightText, System.Drawing.Color.Empty, System.Drawing.Drawing2D.LinearGradientMode.Horizontal));
            this.gridControl_Sequence.TabIndex = 4;
            this.gridControl_Sequence.Text = "gridControl1";
            // 
            // bandedGridView_Sequence
            // 
            this.bandedGridView_Sequence.Bands.AddRange(new DevExpress.XtraGrid.Views.BandedGrid.GridBand[] {
            this.gridBand1});
            this.bandedGridView_Sequence.GridControl = this.gridControl_Sequence;
            this.bandedGridView_Sequence.HorzScrollStep = 10;
            this.bandedGridView_Sequence.HorzScrollVisibility = DevExpress.XtraGrid.Views.Base.ScrollVisibility.Never;
            this.bandedGridView_Sequence.Name = "bandedGridView_Sequence";
            this.bandedGridView_Sequence.OptionsView.ShowGroupedColumns = false;
            this.bandedGridView_Sequence.MouseDown += new System.Windows.Forms.MouseEventHandler(this.bandedGridView_Sequence_MouseDown);
            // 
            // gridBand1
            // 
            this.gridBand1.Caption = "gridBand1";
            this.gridBand1.Name = "gridBand1";
            // 
            // SequenceForm
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 15);
            this.ClientSize = new System.Drawing.Size(848, 466);
            this.Controls.Add(this.gridControl_Sequence);
            this.Controls.Add(this.barDockControlLeft);
            this.Controls.Add(this.barDockControlRight);
            this.Controls.Add(this.barDockControlBottom);
            this.Controls.Add(this.barDockControlTop);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "SequenceForm";
            this.Text = "Practice";
            this.SizeChanged += new System.EventHandler(this.SequenceForm_SizeChanged);
            this.Load += new System.EventHandler(this.SequenceForm_Load);
            this.Closing += new System.ComponentModel.CancelEventHandler(this.SequenceForm_Closing);
            ((System.ComponentModel.ISupportInitialize)(this.bm)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.repositoryItemProgressBar1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridControl_Sequence)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.bandedGridView_Sequence)).EndInit();
            this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Process entry point. It runs a MainForm as the main window, not this form.
		/// </summary>
		[STAThread]
		static void Main() 
		{
			Application.Run(new MainForm());
		}

		#region get set method

		/// <summary>
		/// Tracks unsaved changes and mirrors them in the title. True shows ongralText with a
		/// trailing asterisk and false restores ongralText. Setting the value it already has
		/// returns early and leaves the title alone.
		/// </summary>
		public bool MemberModified
		{
			get
			{
				return memberModified;
			}
			set
			{
				if(MemberModified==value)
				{
					return;
				}
				memberModified = value;
				if(memberModified)
				{
					this.Text = ongralText +"*";
				}
				else
				{
					this.Text = ongralText;
				}
			}
		}

		/// <summary>
		/// Write-only pass-through to MemberModified, so it updates the title too.
		/// </summary>
		public bool MemberModified_InIndependentFiles
		{
			set
			{
				MemberModified = value;
			}
		}

		#endregion ///////////////////
		
		#region Load from window

		/// <summary>
		/// Sequence being edited. It is null until NewFile_Sequence or OpenFile_Sequence succeeds,
		/// or until a caller assigns it before Load.
		/// </summary>
		public Sequence curSequence = null;
		/// <summary>
		/// Flat list of every run of every sample, in sample order. It is the grid's data source,
		/// so a grid row handle indexes straight into it.
		/// </summary>
		public SampleRunList curSampleRunList = null;
		/// <summary>
		/// Title without the modified marker. It is set whenever a folder is chosen and is read by
		/// MemberModified.
		/// </summary>
		private string ongralText = null;
		/// <summary>
		/// Builds the columns, binds the run-row delegates, shows the ready status and binds any
		/// sequence already assigned, then runs the new or open flow. loaded is set before that
		/// flow, so any repeat Load returns at once. Finally the window is maximized and menu
		/// captions are applied in the current language.
		/// </summary>
		private void SequenceForm_Load(object sender, System.EventArgs e)
		{
			if(loaded)
			{
				return;
			}
			DO_Load_gridControl_Sequence();
			openOrCloseSampleRunForm_Delegate = new OpenOrCloseSampleRunForm_Delegate(this.OpenOrCloseSampleRunForm);
			gridControl_Sequence_InvalidateRow_Delegate = new GridControl_Sequence_InvalidateRow_Delegate(this.GridControl_Sequence_InvalidateRow);
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				this.Status_barStaticItem.Caption = "準備";
			}
			else
			{
				this.Status_barStaticItem.Caption = "Ready";
			}

			// A sequence assigned before Load is shown right away; the new/open step below may
			// replace it.
			if(curSequence != null)
			{
				curSampleRunList = curSequence.getCollectedSampleRunList();
				gridControl_Sequence.DataSource = curSampleRunList;
				gridControl_Sequence.RefreshDataSource();
			}

			loaded = true;
			if(openOrNew == enum_OpenOrNew.New)
			{
				NewFile_Sequence();
			}
			else if(openOrNew == enum_OpenOrNew.Open)
			{
				OpenFile_Sequence();
			}

			this.BringToFront();
			this.WindowState = FormWindowState.Maximized;
			Update_Language();
		}

		/// <summary>
		/// Rewrites every menu caption for the current language, so call it after mainForm.language
		/// changes. Grid column captions and status text are set elsewhere and are not touched
		/// here.
		/// </summary>
		public void Update_Language()
		{
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				File_barSubItem.Caption = "檔案";
				OpenFile.Caption = "開啟";
				Save.Caption = "儲存";
				SaveAs.Caption = "另存";
				Edit_barSubItem.Caption = "編輯";
				Acquisition_barSubItem.Caption = "進行";
				Start.Caption = "進行現在的樣品序列";
				Stop.Caption = "停止現在的樣品序列";
				OpenNewFile.Caption = "新增";
				OpenFile_SampleRun.Caption = "開啟樣品測試";
				NewFile_SampleRun.Caption = "新增樣品測試";
				Insert_Sample.Caption = "插入樣品";
				Insert_SampleRun.Caption = "插入樣品測試";
				Delete_Sample.Caption = "刪除樣品";
				Delete_SampleRun.Caption = "刪除樣品測試";
				Copy.Caption = "複製";
				Add_Sample.Caption = "新增樣品";
				Add_SampleRun.Caption = "新增樣品測試";
				Help_barSubItem.Caption = "Help";
				AboutPractice.Caption = "關於 Practice";
				SequenceConfigurations_barButtonItem.Caption = "樣品序列組態";
			}
			else
			{
				File_barSubItem.Caption = "File";
				OpenFile.Caption = "Open";
				Save.Caption = "Save";
				SaveAs.Caption = "Save As";
				Edit_barSubItem.Caption = "Edit";
				Acquisition_barSubItem.Caption = "Acquisition";
				Start.Caption = "Start";
				Stop.Caption = "Stop";
				OpenNewFile.Caption = "New";
				OpenFile_SampleRun.Caption = "Open SampleRun";
				NewFile_SampleRun.Caption = "New SampleRun";
				Insert_Sample.Caption = "Insert Sample";
				Insert_SampleRun.Caption = "Insert SampleRun";
				Delete_Sample.Caption = "Delete Sample";
				Delete_SampleRun.Caption = "Delete SampleRun";
				Copy.Caption = "Copy";
				Add_Sample.Caption = "Add Sample";
				Add_SampleRun.Caption = "Add SampleRun";
				Help_barSubItem.Caption = "Help";
				AboutPractice.Caption = "About Practice";
				SequenceConfigurations_barButtonItem.Caption = "Sequence Configurations";
			}
		}


		/// <summary>
		/// Sum of the five ratios, about 1.0 with the defaults, so multiplying by it leaves widths
		/// nearly unchanged. Changing one ratio also rescales every column, because the total
		/// changes.
		/// </summary>
		public float Ratio_AllColumn
		{
			get
			{
				return 
					ratio_SampleName+ 
					ratio_RunTime_Sample +
					ratio_OpenSampleRun 		+ 
					ratio_SampleRumINF  		+
					ratio_SampleRum_Image;
			}
		}
		/// <summary>
		/// Places the grid under the top bar dock, fills the remaining client area, and rebuilds
		/// one left-fixed band holding five columns. Each width is grid width × ratio ×
		/// Ratio_AllColumn. A 1000-pixel grid gives 100, 100, 200, 400 and 200, and the band takes
		/// their 1000-pixel total. The editor, drawing and validation handlers are attached at the
		/// end.
		/// </summary>
		private void DO_Load_gridControl_Sequence()
		{
			this.SuspendLayout();
       
			gridControl_Sequence.Location = 
				new System.Drawing.Point(0, 
				barDockControlTop.Height);
			gridControl_Sequence.Size = 
				new Size(this.ClientSize.Width ,
				this.ClientSize.Height -barDockControlTop.Height);
			

			bandedGridView_Sequence.ColumnPanelRowHeight= 20;
			bandedGridView_Sequence.GroupPanelText= "";
			// With sorting off and no group panel, a row handle equals the index into
			// curSampleRunList. The draw, click, edit and delete handlers all rely on that.
			bandedGridView_Sequence.OptionsCustomization.AllowSort = false;
			bandedGridView_Sequence.OptionsSelection.MultiSelect = false;; 
			bandedGridView_Sequence.OptionsView.ColumnAutoWidth = false;
			bandedGridView_Sequence.OptionsView.ShowGroupPanel = false;
			// Clearing the designer's band first leaves the rebuilt band as the only one.
			bandedGridView_Sequence.Bands.Clear();
			bandedGridView_Sequence.RowHeight = 30;
			int column_Count_Visible=0;

			column_Count_Visible++;
			GridBand gridBand1;
			gridBand1 = new GridBand();
			// The band starts at zero width, and its MinWidth grows by each column's width as
			// columns are added.
			gridBand1.Fixed = DevExpress.XtraGrid.Columns.FixedStyle.Left;
			gridBand1.MinWidth=0;
			gridBand1.Width=0;
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				gridBand1.Caption = "一般";
			}
			else
			{
				gridBand1.Caption = "Common";
			}

			bandedGridView_Sequence.Bands.Add(gridBand1);



			DevExpress.XtraGrid.Views.BandedGrid.BandedGridColumn bandedGridColumn;
			bandedGridColumn = new DevExpress.XtraGrid.Views.
				BandedGrid.BandedGridColumn();
			bandedGridColumn.FieldName = "SampleName";
			bandedGridColumn.VisibleIndex = column_Count_Visible;
			bandedGridColumn.MinWidth=10;
			
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				bandedGridColumn.Caption = "樣品名稱";
			}
			else
			{
				bandedGridColumn.Caption = "SampleName";
			}

			gridBand1.Columns.Add(bandedGridColumn);
			// Example: a 1000-pixel grid gives (int)(1000 × 0.1 × 1.0) = 100 pixels. The cast
			// truncates any fraction.
			bandedGridColumn.Width=(int)(((gridControl_Sequence.Size.Width*ratio_SampleName)) * Ratio_AllColumn);
			// MinWidth accumulates so the band never shrinks below the sum of its columns.
			gridBand1.MinWidth=gridBand1.MinWidth+bandedGridColumn.Width;

			bandedGridColumn = new DevExpress.XtraGrid.Views.
				BandedGrid.BandedGridColumn();
			bandedGridColumn.FieldName = "RunTime_Sample";
			bandedGridColumn.VisibleIndex = column_Count_Visible;
			bandedGridColumn.MinWidth=10;
			
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				bandedGridColumn.Caption = "進行時間";
			}
			else
			{
				bandedGridColumn.Caption = "RunTime";
			}

			gridBand1.Columns.Add(bandedGridColumn);
            bandedGridColumn.Width=(int)(gridControl_Sequence.Size.Width*ratio_RunTime_Sample * Ratio_AllColumn);
			gridBand1.MinWidth=gridBand1.MinWidth+bandedGridColumn.Width;

			bandedGridColumn = new DevExpress.XtraGrid.Views.
				BandedGrid.BandedGridColumn();
			bandedGridColumn.FieldName = "SampleRumINF";
			bandedGridColumn.VisibleIndex = column_Count_Visible;
			bandedGridColumn.MinWidth=10;
			
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				bandedGridColumn.Caption = "樣品測試資訊";
			}
			else
			{
				bandedGridColumn.Caption = "SampleRum INF";
			}

			// The three display-only columns keep a fixed width.
			bandedGridColumn.Options |= DevExpress.XtraGrid.Columns.ColumnOptions.FixedWidth;
			gridBand1.Columns.Add(bandedGridColumn);
			bandedGridColumn.Width=(int)(gridControl_Sequence.Size.Width*ratio_SampleRumINF* Ratio_AllColumn);
			gridBand1.MinWidth=gridBand1.MinWidth+bandedGridColumn.Width;


			bandedGridColumn = new DevExpress.XtraGrid.Views.
				BandedGrid.BandedGridColumn();
			bandedGridColumn.FieldName = "SampleRum_Image";
			bandedGridColumn.VisibleIndex = column_Count_Visible;
			bandedGridColumn.MinWidth=10;
			
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				bandedGridColumn.Caption = "縮圖";
			}
			else
			{
				bandedGridColumn.Caption = "Image";
			}

			bandedGridColumn.Options |= DevExpress.XtraGrid.Columns.ColumnOptions.FixedWidth;
			gridBand1.Columns.Add(bandedGridColumn);
			bandedGridColumn.Width=(int)(gridControl_Sequence.Size.Width*ratio_SampleRum_Image* Ratio_AllColumn);
			gridBand1.MinWidth=gridBand1.MinWidth+bandedGridColumn.Width;


			bandedGridColumn = new DevExpress.XtraGrid.Views.
				BandedGrid.BandedGridColumn();
			bandedGridColumn.FieldName = "OpenSampleRun";
			bandedGridColumn.VisibleIndex = column_Count_Visible;
			bandedGridColumn.MinWidth=10;
			
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				bandedGridColumn.Caption = "開啟";
			}
			else
			{
				bandedGridColumn.Caption = "Open";
			}
			bandedGridColumn.Options |= DevExpress.XtraGrid.Columns.ColumnOptions.FixedWidth;
			
			gridBand1.Columns.Add(bandedGridColumn);
			bandedGridColumn.Width=(int)(gridControl_Sequence.Size.Width*ratio_OpenSampleRun * Ratio_AllColumn);
			gridBand1.MinWidth=gridBand1.MinWidth+bandedGridColumn.Width;

			// Band width is the running total, for example 100+100+200+400+200 = 1000 on a
			// 1000-pixel grid.
			gridBand1.Width=gridBand1.MinWidth;

			// CustomRowCellEdit and ShowingEditor together make the image, info and open columns
			// read-only. CustomDrawCell paints those columns, and ValidatingEditor checks run-time
			// and name edits.
			bandedGridView_Sequence.
				CustomRowCellEdit += 
				new CustomRowCellEditEventHandler(On_CustomRowCellEdit_bandedGridView_Sequence);
			bandedGridView_Sequence.
				CustomDrawCell += 
				new DevExpress.XtraGrid.Views.Base.RowCellCustomDrawEventHandler(bandedGridView_Sequence_CustomDrawCell);
			bandedGridView_Sequence.ValidatingEditor += new DevExpress.XtraEditors.Controls.BaseContainerValidateEditorEventHandler(this.On_ValidatingEditor_bandedGridView_Sequence);
			
			bandedGridView_Sequence.ShowingEditor += new CancelEventHandler(bandedGridView_Sequence_ShowingEditor);
			
			
			this.ResumeLayout();
		}

		/// <summary>
		/// Removes the in-place editor from the three painted columns, which leaves editors only on
		/// SampleName and RunTime_Sample.
		/// </summary>
		private void On_CustomRowCellEdit_bandedGridView_Sequence(object sender, CustomRowCellEditEventArgs e)
		{
			if(e.Column.FieldName=="OpenSampleRun")
			{
				e.RepositoryItem = null;
			}
			if(e.Column.FieldName=="SampleRum_Image")
			{
				e.RepositoryItem = null;
			}
			if(e.Column.FieldName=="SampleRumINF")
			{
				e.RepositoryItem = null;
			}
		}
		/// <summary>
		/// Cancels editing in the same three columns. It returns early when no column has focus.
		/// </summary>
		private void bandedGridView_Sequence_ShowingEditor(object sender, CancelEventArgs e)
		{
			if(bandedGridView_Sequence.FocusedColumn == null)
			{
				return;
			}
			if(bandedGridView_Sequence.FocusedColumn.FieldName=="OpenSampleRun")
			{
				e.Cancel = true;
			}
			if(bandedGridView_Sequence.FocusedColumn.FieldName=="SampleRum_Image")
			{
				e.Cancel = true;
			}
			if(bandedGridView_Sequence.FocusedColumn.FieldName=="SampleRumINF")
			{
				e.Cancel = true;
			}
		}
		/// <summary>
		/// Paints the three custom columns and leaves the rest to the grid. The row handle indexes
		/// curSampleRunList directly, which holds while the view is unsorted.
		/// </summary>
		private void  bandedGridView_Sequence_CustomDrawCell(object sender, DevExpress.XtraGrid.Views.Base.RowCellCustomDrawEventArgs e)
		{
			SampleRun sampleRun = curSampleRunList[e.RowHandle];
			if(e.Column.FieldName=="SampleRum_Image")
			{
				// curSequence.MemberModified is saved here and restored after drawing, so painting
				// a thumbnail leaves the flag as it was before GetImage ran.
				bool beforedrawn = curSequence.MemberModified;
				// The image is requested at the cell's size with origin 0,0, then drawn into the
				// cell's bounds.
				Image image = sampleRun.GetImage(new System.Drawing.Rectangle(0 , 0 , e.Bounds.Width ,e.Bounds.Height));
				if(image!= null)
				{
					e.Graphics.DrawImage(image,e.Bounds);
				}
				// Handled is set even when no image comes back, so the grid does not draw its own
				// content into an empty thumbnail cell.
				e.Handled = true;
				curSequence.MemberModified = beforedrawn;
			}
			else if(e.Column.FieldName == "OpenSampleRun")
			{
				string ch = "";
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					ch = " 開啟 ";
				}
				else
				{
					ch = " Open ";
				}
				// The font is sized by GraphicRelateds.CalculateFontHeightAndWidth from the label
				// and the cell's width and height before the label is drawn in blue.
				System.Drawing.Font f = GraphicRelateds.CalculateFontHeightAndWidth(e.Graphics,ch,e.Bounds.Width,e.Bounds.Height);
				e.Graphics.DrawString(ch, f, Brushes.Blue, e.Bounds);
				e.Handled = true;
			}
			else if(e.Column.FieldName == "SampleRumINF")
			{
				string str = null;
				// The fill colour comes from the run's detector thread. With no thread the cell is
				// white with no suffix. With a thread while isInWaitingState is set it is light
				// blue with a waiting label, and otherwise pink with a running label.
				if(sampleRun.detectorDataList.startToRun!=null)				
				{
					if(!sampleRun.isInWaitingState)
					{
						e.Graphics.FillRectangle(Brushes.Pink,
							new Rectangle(e.Bounds.Left,
							e.Bounds.Top,
							e.Bounds.Width,
							e.Bounds.Height));
						if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
						{
							str = "進行中";
						}
						else
						{
							str = "Running";
						}
					}
					else
					{
						e.Graphics.FillRectangle(Brushes.LightBlue,
							new Rectangle(e.Bounds.Left,
							e.Bounds.Top,
							e.Bounds.Width,
							e.Bounds.Height));
						if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
						{
							str = "等待中";
						}
						else
						{
							str = "Wating to start";
						}
					}

				}
				else
				{
					e.Graphics.FillRectangle(Brushes.White,
						new Rectangle(e.Bounds.Left,
						e.Bounds.Top,e.Bounds.Width,e.Bounds.Height));
					str = "";
				}
				// The drawn text is the run's SampleRumINF value followed by that status suffix,
				// in black over the fill, with a font fitted to the cell.
				System.Drawing.Font f = GraphicRelateds.CalculateFontHeightAndWidth(e.Graphics,sampleRun.SampleRumINF+str,e.Bounds.Width,e.Bounds.Height);
				e.Graphics.DrawString(sampleRun.SampleRumINF+str,f , Brushes.Black, e.Bounds);
				e.Handled = true;
			}
			else
			{
				e.Handled = false;
			}

		}


		/// <summary>
		/// Detaches the grid, then rebinds it to a freshly collected run list so that runs added or
		/// removed in curSequence appear. curSequence must not be null.
		/// </summary>
		public void GridControl_RefreshDataSource()
		{
			gridControl_Sequence.DataSource = null;
			gridControl_Sequence.RefreshDataSource();
			curSampleRunList = curSequence.getCollectedSampleRunList();
			gridControl_Sequence.DataSource = curSampleRunList;
			gridControl_Sequence.RefreshDataSource();
		}
		/// <summary>
		/// Validates in-place edits. RunTime_Sample must convert to an integer from 0 to 200
		/// inclusive: 250 fails the range check and "abc" fails conversion, each with a message in
		/// the current language. An edit to SampleName is a rename that moves files on disk and
		/// saves at once.
		/// </summary>
		private void On_ValidatingEditor_bandedGridView_Sequence(object sender, DevExpress.XtraEditors.Controls.BaseContainerValidateEditorEventArgs e)
		{
			if(bandedGridView_Sequence.FocusedColumn.FieldName=="RunTime_Sample")
			{
				try
				{
					Int32 ttt = System.Convert.ToInt32(e.Value);
					if(ttt<0 || ttt>200)
					{
						if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
						{
							e.ErrorText = "值過小( < 0 )或過大( > 200)";
						}
						else
						{
							e.ErrorText = "Values are limited between 0 and 200";
						}
						e.Valid = false;
					}
				}
				catch
				{
					if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
					{
						e.ErrorText = "無效的參數";
					}
					else
					{
						e.ErrorText = "Invalid value";
					}
					e.Valid = false;
				}
			}
			else if(bandedGridView_Sequence.FocusedColumn.FieldName=="SampleName")
			{
				// Unsaved sequence changes are serialized before any file is renamed.
				if(curSequence.MemberModified)
				{
					curSequence.Serialize();
				}
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					// Answering No marks the edit invalid, but the checks below still run and may
					// replace the error text.
					if(MessageBox.Show("確定要改名？","更名確認",
						MessageBoxButtons.YesNo) == DialogResult.No)
					{
						e.Valid = false;
					}
				}
				else
				{
					if(MessageBox.Show("Sure to change name？","Confirm to change",
						MessageBoxButtons.YesNo) == DialogResult.No)
					{
						e.Valid = false;
					}
				}

				string str = System.Convert.ToString(e.Value);
				// Any sample whose name equals the entered text makes the edit invalid, including
				// the sample being edited.
				for(int i = 0 ; i < curSequence.sampleList.Count; i++)
				{
					Sample sample = curSequence.sampleList[i];
					if(str == sample.Name)
					{
						if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
						{
							e.ErrorText = " 已有相同之名稱 ";
						}
						else
						{
							e.ErrorText = " file with same name exists";
						}
						e.Valid = false;
					}
				}
				// Sequence.ValidFileName decides whether the text can be used as part of a file
				// name.
				if(Sequence.ValidFileName(str)==false)
				{
					if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
					{
						e.ErrorText = "無效的檔案名稱";
					}
					else
					{
						e.ErrorText = "Invalid file name";
					}
					e.Valid = false;
				}

				// Runs only when every check passed. Each run file is copied to the new name with
				// overwrite on, the old file is deleted, and the run's fileName is updated. For
				// example, renaming S1 to A moves S1_R1.sru and S1_R2.sru to A_R1.sru and
				// A_R2.sru.
				if(e.Valid)
				{
					if(bandedGridView_Sequence.FocusedRowHandle<0)
					{
						return;
					}
					// The focused row's run leads to its owning sample through
					// Get_ParentObject("Sample").
					Sample sample = (Sample)curSampleRunList[bandedGridView_Sequence.FocusedRowHandle].Get_ParentObject("Sample");
					for(int i = 0 ; i < sample.sampleRunList.Count; i++)
					{
						SampleRun sampleRun = sample.sampleRunList[i];
						string beforeFileString = 
							curSequence.FolderToSaveTo+"\\"+
							sample.sampleRunList[i].fileName;
						string afterFileString=curSequence.FolderToSaveTo+"\\"+
							str 
							+"_R" 
							+(i+1).ToString() 
							+".sru";
						System.IO.File.Copy(beforeFileString , 
							afterFileString , 
							true);
						System.IO.File.Delete(
							beforeFileString);

						sampleRun.fileName = 
							str 
							+"_R" 
							+sampleRun.IndexInList_1_Based.ToString() 
							+".sru";

					}

					sample.Name = str;

					// The renamed sample is flagged and saved at once, so the stored structure
					// matches the renamed files.
					curSequence.MemberModified = true;
					curSequence.Serialize();
				}
			}
		}




		/// <summary>
		/// A press on an Open cell posts OpenOrCloseSampleRunForm for that row's run with
		/// BeginInvoke, so the window opens after the grid finishes handling the click. Presses
		/// outside row cells, such as on headers, are ignored.
		/// </summary>
		private void bandedGridView_Sequence_MouseDown(object sender, MouseEventArgs e)
		{
			DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo hitInfo = bandedGridView_Sequence.CalcHitInfo(new Point(e.X, e.Y));
			if (!hitInfo.InRowCell)
			{
				return;
			}
			if(hitInfo.Column.FieldName== "OpenSampleRun")
			{
				BeginInvoke(openOrCloseSampleRunForm_Delegate,new object[2]{curSampleRunList[hitInfo.RowHandle] ,true});
			}
		}

		/// <summary>
		/// Keeps the grid filling the client area below the top dock. Only position and size change
		/// here; column widths are not recomputed.
		/// </summary>
		private void SequenceForm_SizeChanged(object sender, System.EventArgs e)
		{
			gridControl_Sequence.Location = 
				new System.Drawing.Point(0, 
				barDockControlTop.Height);
			gridControl_Sequence.Size = 
				new Size(this.ClientSize.Width ,
				this.ClientSize.Height - barDockControlTop.Height);
		}

		/// <summary>
		/// Rebuilds the band and its columns at the grid's current width.
		/// </summary>
		private void gridControl_Sequence_SizeChanged(object sender, System.EventArgs e)
		{
			this.DO_Load_gridControl_Sequence();
		}



		/// <summary>
		/// Closing is refused while the sequence thread is set. With unsaved changes, Yes saves and
		/// closes, No closes without saving, and Cancel keeps the form open.
		/// </summary>
		private void SequenceForm_Closing(object sender, CancelEventArgs e)
		{
			if(curSequence != null && curSequence.startToRun!=null)
			{

				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					MessageBox.Show("尚有序列或樣品測試進行中");
				}
				else
				{
					MessageBox.Show("Running");
				}
				e.Cancel = true;
				return;
			}
			if(curSequence != null && curSequence.MemberModified)
			{
				DialogResult result = new DialogResult();
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					result = MessageBox.Show("檔案已有變更,請問是否儲存？","Practice",MessageBoxButtons.YesNoCancel);
				}
				else
				{
					result = MessageBox.Show("To save, if changed？","Practice",MessageBoxButtons.YesNoCancel);
				}
				if(result == DialogResult.Yes)
				{
					curSequence.Serialize();
				}
				else if(result == DialogResult.Cancel)
				{
					e.Cancel = true;
					return;
				}
			}
		}

		/// <summary>
		/// When deviceIsRunning is already set, it only reports which side is busy. Otherwise, with
		/// a sequence loaded, it requires mainForm.deviceList.IsAllDeviceValid() and then runs
		/// curSequence.StartToRun on a new thread stored in curSequence.startToRun. If that thread
		/// is already set, only the status text is refreshed.
		/// </summary>
		private void Start_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			if(deviceIsRunning)
			{
				// curSequence.startToRun tells this sequence running apart from another sequence
				// or sample run having started.
				if(curSequence.startToRun != null)
				{
					if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
					{
						System.Windows.Forms.MessageBox.Show(" 已啟動 ");
					}
					else
					{
						System.Windows.Forms.MessageBox.Show(" Running ");
					}
				}
				else
				{
					if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
					{
						System.Windows.Forms.MessageBox.Show("已有序列或樣品已啟動");
					}
					else
					{
						System.Windows.Forms.MessageBox.Show("Sequence or Sample is Running ");
					}
				}
				return;
			}
			if(curSequence != null)
			{
				if(mainForm.deviceList.IsAllDeviceValid()==false)
				{
					if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
					{
						System.Windows.Forms.MessageBox.Show(" 無偵檢器 ");
					}
					else
					{
						System.Windows.Forms.MessageBox.Show(" No detector available ");
					}
					return;
				}
				if(curSequence.startToRun == null)
				{
					// The thread is stored on the sequence before it starts. Closing, Save, SaveAs
					// and the standalone run handlers read that field to detect a running
					// sequence.
					curSequence.startToRun=new System.Threading.Thread(new System.Threading.ThreadStart(curSequence.StartToRun));
					curSequence.startToRun.Start();
					deviceIsRunning = true;
					if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
					{
						this.Status_barStaticItem.Caption = "序列進行中";
					}
					else
					{
						this.Status_barStaticItem.Caption = "Running";
					}

				}
				else
				{
					if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
					{
						this.Status_barStaticItem.Caption = "進行中";
					}
					else
					{
						this.Status_barStaticItem.Caption = "Running";
					}
				}
			}
		}

		/// <summary>
		/// Calls StopToRun when the sequence's thread is set and shows the ready status. With no
		/// sequence or no thread it does nothing.
		/// </summary>
		public void Stop_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			if(curSequence!=null && curSequence.startToRun!=null)
			{
				curSequence.StopToRun();
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					this.Status_barStaticItem.Caption = "準備";
				}
				else
				{
					this.Status_barStaticItem.Caption = "Ready";
				}
			}
		}

		/// <summary>
		/// Creates a sequence in a folder that has no sequence_structure.bin, using the counts from
		/// SetNewSequenceForm. Returns false and raises askedToBeDisposed if the folder choice or
		/// the dialog is cancelled. Samples are named S1, S2, … and runs S&lt;n&gt;_R&lt;m&gt;.sru,
		/// so 2 samples with 3 runs give S1_R1.sru through S2_R3.sru. It then serializes, binds the
		/// grid and titles the form with the folder.
		/// </summary>
		public bool NewFile_Sequence()
		{
			string selectFolderString = 
				GetNewSequenceFolder("New");
			// An empty string from the folder picker means it was cancelled or the folder was
			// refused.
			if(selectFolderString=="")
			{
				this.askedToBeDisposed=true;
				return false;
			}
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				this.Status_barStaticItem.Caption = "建構中.....";
			}
			else
			{
				this.Status_barStaticItem.Caption = "Constructing.....";
			}

			this.Update();
			// The grid is detached before the dialog opens, so a cancelled dialog leaves it empty.
			gridControl_Sequence.DataSource = null;
			gridControl_Sequence.RefreshDataSource();
			setNewSequenceForm = new SetNewSequenceForm(this);
			if(setNewSequenceForm.ShowDialog()==DialogResult.Cancel)
			{
				this.askedToBeDisposed=true;
				return false;
			}

			curSequence = new Sequence(this);
			curSequence.sequenceForm = this;
			curSequence.FolderToSaveTo = selectFolderString;
			// The new sequence is flagged unsaved before it is built, and Serialize below writes
			// it out.
			curSequence.MemberModified = true;



			for(int i = 0; i< setNewSequenceForm.sampleCount;i++)
			{
				// The sample is added before it is named, so its name reflects its position in the
				// list; the third sample becomes S3.
				Sample sample= new Sample(curSequence.sampleList);
				curSequence.sampleList.Add(sample);
				sample.Name=
					"S"
					+sample.IndexInList_1_Based.ToString();

				int j;
				SampleRun sampleRun;
				for(j = 0; j < setNewSequenceForm.sampleRunCount; j++)
				{
					sampleRun = new SampleRun(sample.sampleRunList);
					sampleRun.fileName=sample.Name+"_R"+sampleRun.IndexInList_1_Based.ToString()+".sru";
					sampleRun.MemberModified = true;
					sample.sampleRunList.Add(sampleRun);
				}
				// Every sample gets the run time chosen in the dialog.
				sample.RunTime=setNewSequenceForm.sampleRunTime;

				// With a divider of 1, the bar shows 10 on every pass, then 100 once all samples
				// exist, and 0 when done.
				int progressbarControl_divider=1;


				progressbarControl_barEditItem.EditValue=10*progressbarControl_divider;
				Update();
			}
			progressbarControl_barEditItem.EditValue=100;
			curSequence.Serialize();
			curSampleRunList=curSequence.getCollectedSampleRunList();
			gridControl_Sequence.DataSource=curSampleRunList;
			gridControl_Sequence.RefreshDataSource();
			// The title becomes the main form's base text plus the folder, and ongralText keeps
			// that for the modified marker.
			this.Text = mainForm.textBase +" - "+selectFolderString;
			ongralText = this.Text;
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				this.Status_barStaticItem.Caption = "準備";
			}
			else
			{
				this.Status_barStaticItem.Caption = "Ready";
			}
			
			progressbarControl_barEditItem.EditValue=0;
			return true;
		}
		
		
		/// <summary>
		/// Shows a folder picker and returns the chosen path, or "" on cancel or refusal. "New" and
		/// "SaveAs" refuse a folder that already holds sequence_structure.bin, and "Open" refuses
		/// one that lacks it. Any other argument returns "" without showing a dialog.
		/// </summary>
		private string GetNewSequenceFolder(string str)
		{
			if(str == "New")
			{
				FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog();
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					folderBrowserDialog.Description = " 請新增一個資料夾,新增後,選擇該資料夾,以儲存新樣品序列的全部檔案 ";
				}
				else
				{
					folderBrowserDialog.Description = "Create one folder and select it for storing all files for the new sequence";
				}
				folderBrowserDialog.ShowNewFolderButton = true;
				if(folderBrowserDialog.ShowDialog()== DialogResult.OK)
				{
					if(System.IO.File.Exists(folderBrowserDialog.SelectedPath+"\\sequence_structure.bin"))
					{
						if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
						{
							System.Windows.Forms.MessageBox.Show(this,"檔案已存在, 請新增資料夾" ,"檔案已存在");
						}
						else
						{
							System.Windows.Forms.MessageBox.Show(this,"File exists, create other folder to save" ,"File exists");
						}
						return "";
					}
					return folderBrowserDialog.SelectedPath;
				}
				else
				{
					return "";
				}
			}
			else if(str == "Open")
			{
				FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog();
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					folderBrowserDialog.Description = " 請選擇一個樣品序列資料夾 ";
				}
				else
				{
					folderBrowserDialog.Description = " Please select one Sequence folder ";
				}
				folderBrowserDialog.ShowNewFolderButton = false;
				if(folderBrowserDialog.ShowDialog()== DialogResult.OK)
				{
					// A folder without the structure file is refused here, before any stream is
					// opened.
					if(!System.IO.File.Exists(folderBrowserDialog.SelectedPath+"\\sequence_structure.bin"))
					{
						if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
						{
							System.Windows.Forms.MessageBox.Show(this,"檔案不存在或已毀損" ,"錯誤");
						}
						else
						{
							System.Windows.Forms.MessageBox.Show(this,"One or more files do not exist, or destroyed" ,"File error");
						}
						return "";
					}
					return folderBrowserDialog.SelectedPath;
				}
				else
				{
					return "";
				}
			}
			else if(str == "SaveAs")
			{
				FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog();
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					folderBrowserDialog.Description = " 請新增一個資料夾,新增後,選擇該資料夾,以儲存新樣品序列的全部檔案 ";
				}
				else
				{
					folderBrowserDialog.Description = "Create one folder and select it for storing all files for the new sequence";
				}
				folderBrowserDialog.ShowNewFolderButton = true;
				if(folderBrowserDialog.ShowDialog()== DialogResult.OK)
				{
					if(System.IO.File.Exists(folderBrowserDialog.SelectedPath+"\\sequence_structure.bin"))
					{
						if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
						{
							System.Windows.Forms.MessageBox.Show(this,"檔案已存在, 請新增資料夾" ,"檔案已存在");
						}
						else
						{
							System.Windows.Forms.MessageBox.Show(this,"File exists, create other folder to save" ,"File exists");
						}
						return "";
					}
					return folderBrowserDialog.SelectedPath;
				}
				else
				{
					return "";
				}
			}
			return "";
		}

		/// <summary>
		/// Finds the run by reference and repaints its row, using the list index as the row handle.
		/// A run that is not in the list is ignored.
		/// </summary>
		public void GridControl_Sequence_InvalidateRow(SampleRun sampleRun)
		{
			for(int i  = 0; i < curSampleRunList.Count; i++)
			{
				// Casting both sides to object forces a reference comparison, even if SampleRun
				// defines its own ==.
				if((object)curSampleRunList[i] == (object)sampleRun)
				{
					bandedGridView_Sequence.InvalidateRow(i);
					return;
				}
			}
		}
		/// <summary>
		/// When toOpen is true, it brings an existing window forward maximized, or creates and
		/// shows a SampleRunForm titled with the run's file name. When toOpen is false, it disposes
		/// the window only if the run's detector thread is null, and any error from Dispose is
		/// discarded.
		/// </summary>
		public void OpenOrCloseSampleRunForm(SampleRun sampleRun , bool toOpen)
		{
			if(toOpen)
			{
				if(sampleRun.sampleRunForm !=null)
				{
					sampleRun.sampleRunForm.BringToFront();
					sampleRun.sampleRunForm.WindowState = FormWindowState.Maximized;
				}
				else
				{
					SampleRunForm sampleRunForm = new SampleRunForm(sampleRun);
					sampleRunForm.Text=("SampleRun - "+sampleRunForm.sampleRun.fileName);
					sampleRunForm.Show();
				}
			}
			else
			{
				if(sampleRun.sampleRunForm !=null)
				{
					if(sampleRun.detectorDataList.startToRun==null)
					{
						try
						{
							sampleRun.sampleRunForm.Dispose();
						}
						catch
						{
						}
					}
				}
			}
		}
		#endregion /////////////


		/// <summary>
		/// Creates a standalone run outside the sequence. The user picks a .sru path, an empty
		/// SampleRun is serialized into it, and its window opens through the posted delegate. It is
		/// ignored while the sequence thread is set, and the status returns to ready whether or not
		/// a file was chosen.
		/// </summary>
		private void NewFile_SampleRun_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{

			if(curSequence!= null && curSequence.startToRun!=null)
			{
				return;
			}

			System.IO.Stream myStream=null;
			SaveFileDialog saveFileDlg = new SaveFileDialog();

			saveFileDlg.Filter = "SampleRun files (*.sru)|*.sru" ;
			saveFileDlg.FilterIndex = 1;
			saveFileDlg.RestoreDirectory = true;
			saveFileDlg.InitialDirectory="c:\\";

			if(saveFileDlg.ShowDialog()==DialogResult.OK)
			{
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					this.Status_barStaticItem.Caption = "建構中.....";
				}
				else
				{
					this.Status_barStaticItem.Caption = "Constructing.....";
				}

				this.Update();

				// SaveFileDialog.OpenFile creates or truncates the chosen file. The stream is
				// closed before the window opens.
				if((myStream = saveFileDlg.OpenFile()) != null)
				{
					SampleRun sampleRun = new SampleRun(this);
					sampleRun.fileName=saveFileDlg.FileName;

					BinaryFormatter bFormatter = new BinaryFormatter();
					sampleRun.Serialize(myStream,bFormatter);
					myStream.Close();

					BeginInvoke(openOrCloseSampleRunForm_Delegate,new object[2]{sampleRun,true});
				}
			}
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				this.Status_barStaticItem.Caption = "準備";
			}
			else
			{
				this.Status_barStaticItem.Caption = "Ready";
			}
		}
		/// <summary>
		/// Clears the grid, lets the user pick a folder holding sequence_structure.bin, and
		/// deserializes it into a new Sequence. A cancelled pick or a failed DeSerialize raises
		/// askedToBeDisposed and returns false. On a failed load the title already names the
		/// folder. Progress shows 30 before reading, 80 after, 100 once bound, and then 0.
		/// </summary>
		private  bool OpenFile_Sequence()
		{
			this.gridControl_Sequence.DataSource = null;
			gridControl_Sequence.RefreshDataSource();
			string selectFolderString = 
				GetNewSequenceFolder("Open");
			if(selectFolderString=="")
			{
				this.askedToBeDisposed=true;
				return false;
			}
				

			string fileString = selectFolderString+"\\sequence_structure.bin";
			this.Text = mainForm.textBase +" - "+selectFolderString;
			ongralText = this.Text;
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				this.Status_barStaticItem.Caption = "載入中.....";
			}
			else
			{
				this.Status_barStaticItem.Caption = "Loading.....";
			}

			this.Update();

			// The file is opened read-write, with other readers allowed but no other writers.
			System.IO.Stream myStream = new System.IO.FileStream(fileString,System.IO.FileMode.Open,System.IO.FileAccess.ReadWrite,System.IO.FileShare.Read);
			// Type names read from the stream are resolved through ProgramTypesBinder.
			BinaryFormatter bFormatter = new BinaryFormatter { Binder = new ProgramTypesBinder() };
			curSequence = new Sequence(this);
			progressbarControl_barEditItem.EditValue=30;
			Update();
			curSequence.FolderToSaveTo=selectFolderString;
			// On failure the stream is closed and the half-built sequence stays in curSequence.
			if(curSequence.DeSerialize(myStream,bFormatter)==false)
			{
				myStream.Close();
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					MessageBox.Show("載入檔案錯誤，檔案無法完整開啟");
				}
				else
				{
					MessageBox.Show("File loading error");
				}
				this.askedToBeDisposed = true;
				return false;
			}
			// FolderToSaveTo is set again after DeSerialize, so the chosen folder is the one in
			// use whatever loading assigned.
			curSequence.FolderToSaveTo=selectFolderString;

			curSequence.sequenceForm = this;
			myStream.Close();

			progressbarControl_barEditItem.EditValue=80;
			Update();
			curSampleRunList=curSequence.getCollectedSampleRunList();
			gridControl_Sequence.DataSource=curSampleRunList;
			gridControl_Sequence.RefreshDataSource();
			progressbarControl_barEditItem.EditValue=100;
			Update();
			
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				this.Status_barStaticItem.Caption = " 準備 ";
			}
			else
			{
				this.Status_barStaticItem.Caption = " Ready ";
			}
			
			progressbarControl_barEditItem.EditValue=0;
			return true;
		}
		/// <summary>
		/// Loads a standalone .sru file into a new SampleRun and opens its window. Both fileName
		/// and name receive the full path. It is ignored while the sequence thread is set.
		/// </summary>
		private void OpenFile_SampleRun_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			if(curSequence!= null && curSequence.startToRun!=null)
			{
				return;
			}

			System.IO.Stream myStream=null;
			OpenFileDialog openFileDialog = new OpenFileDialog();

			openFileDialog.Filter = "SampleRun files (*.sru)|*.sru" ;
			openFileDialog.FilterIndex = 1;
			openFileDialog.RestoreDirectory = true;
			openFileDialog.InitialDirectory="c:\\";

			if(openFileDialog.ShowDialog()==DialogResult.OK)
			{
				SampleRun sampleRun = new SampleRun(this);
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					this.Status_barStaticItem.Caption = "載入中.....";
				}
				else
				{
					this.Status_barStaticItem.Caption = "Loading.....";
				}

				this.Update();
				if((myStream = openFileDialog.OpenFile()) != null)
				{
					sampleRun.fileName=openFileDialog.FileName;
					sampleRun.name = openFileDialog.FileName;
					BinaryFormatter bFormatter = new BinaryFormatter { Binder = new ProgramTypesBinder() };
					sampleRun.DeSerialize(myStream,bFormatter);
					myStream.Close();
					BeginInvoke(openOrCloseSampleRunForm_Delegate,new object[2]{sampleRun,true});
				}
			}
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				this.Status_barStaticItem.Caption = "準備";
			}
			else
			{
				this.Status_barStaticItem.Caption = "Ready";
			}
		}

		/// <summary>
		/// Serializes the sequence in place. It refuses with a message when there is no sequence or
		/// when its thread is set.
		/// </summary>
		public void Save_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			if(curSequence==null)
			{
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					System.Windows.Forms.MessageBox.Show("無資料");
				}
				else
				{
					System.Windows.Forms.MessageBox.Show("No Data");
				}
				return;
			}
			if(curSequence!=null && curSequence.startToRun != null)
			{
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					System.Windows.Forms.MessageBox.Show(" 正在接收偵檢器訊號,無法儲存 ");
				}
				else
				{
					System.Windows.Forms.MessageBox.Show(" Running, saving failed");
				}
				return;
			}
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				this.Status_barStaticItem.Caption = "儲存中.....";
			}
			else
			{
				this.Status_barStaticItem.Caption = "Saving data .....";
			}
			
			this.Update();
			curSequence.Serialize();

			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				this.Status_barStaticItem.Caption = "準備";
			}
			else
			{
				this.Status_barStaticItem.Caption = "Ready";
			}
		}
		/// <summary>
		/// Writes the whole sequence into a new folder without sequence_structure.bin and retitles
		/// the form. Every run is passed through CheckToLoadedFormFile and flagged modified before
		/// the folder switch, so each counts as changed when Serialize runs. Each run then goes
		/// through CheckToReleaseFromFile afterwards.
		/// </summary>
		private void SaveAs_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{


			if(curSequence==null)
			{
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					System.Windows.Forms.MessageBox.Show("無資料");
				}
				else
				{
					System.Windows.Forms.MessageBox.Show("No Data");
				}
				return;
			}

			if(curSequence!=null && curSequence.startToRun != null)
			{
				if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
				{
					System.Windows.Forms.MessageBox.Show(" 正在接收偵檢器訊號, 無法儲存 ");
				}
				else
				{
					System.Windows.Forms.MessageBox.Show(" Running, saving failed");
				}
				return;
			}
			string selectFolderString = 
				GetNewSequenceFolder("SaveAs");
			if(selectFolderString=="")
			{
				return;
			}
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				this.Status_barStaticItem.Caption = "儲存中.....";
			}
			else
			{
				this.Status_barStaticItem.Caption = "Saving data .....";
			}

			this.Update();
			// This pass runs while FolderToSaveTo still names the old folder; the switch happens
			// only after it.
			for(int i = 0; i < curSampleRunList.Count; i++)
			{
				curSampleRunList[i].CheckToLoadedFormFile();
				curSampleRunList[i].MemberModified = true;
			}
			curSequence.FolderToSaveTo=selectFolderString;
			curSequence.MemberModified = true;
			curSequence.Serialize();
			for(int i = 0; i < curSampleRunList.Count; i++)
			{
				curSampleRunList[i].CheckToReleaseFromFile();
			}
			this.Text = mainForm.textBase +" - "+selectFolderString;
			ongralText = this.Text;
			this.progressbarControl_barEditItem.EditValue = 0;
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				this.Status_barStaticItem.Caption = "準備";
			}
			else
			{
				this.Status_barStaticItem.Caption = "Ready";
			}
		}



		private void Copy_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
		}

		/// <summary>
		/// Appends a sample with a unique name and as many empty runs as the focused row's sample
		/// has; run data is not copied. The grid is detached during the change, the sequence is
		/// serialized and marked saved, and the grid rebinds to a fresh run list.
		/// </summary>
		private void Add_Sample_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{

			if(bandedGridView_Sequence.FocusedRowHandle < 0)
			{
				return;
			}
			gridControl_Sequence.DataSource = null;
			gridControl_Sequence.RefreshDataSource();
			Sample copiedSample = (Sample)curSampleRunList[bandedGridView_Sequence.FocusedRowHandle].Get_ParentObject("Sample");
			Sample sampleNew= new Sample(curSequence.sampleList);
			
			
			
			
			sampleNew.Name="New";
			bool done = false;
			int count = 1;
			// Scans names until none matches, trying New first, then New2, New3 and so on. With
			// samples S1, New and New2 the name moves from New to New2 to New3 and stops there.
			while(!done)
			{
				for(int i = 0 ; i < curSequence.sampleList.Count; i++)
				{
					Sample sample = curSequence.sampleList[i];
					if(sampleNew.Name==sample.Name)
					{
						count++;
						sampleNew.Name= "New"+count;
						break;
					}
					else if (i+1 == curSequence.sampleList.Count && sampleNew.Name != sample.Name)
					{
						done= true;
					}
				}
			}
			curSequence.sampleList.Add(sampleNew);
			


			// New run files follow the <name>_R<index>.sru pattern, for example New3_R1.sru.
			for(int i = 0; i < copiedSample.sampleRunList.Count; i++)
			{
				SampleRun sampleRun = new SampleRun(sampleNew.sampleRunList);

				sampleNew.sampleRunList.Add(sampleRun);
				sampleRun.fileName=sampleNew.Name+"_R"+sampleRun.IndexInList_1_Based.ToString()+".sru";

			}
			curSequence.Serialize();
			// Cleared right after Serialize, because the structure has just been written.
			curSequence.MemberModified=false;

			curSampleRunList=curSequence.getCollectedSampleRunList();
			gridControl_Sequence.DataSource=curSampleRunList;
			gridControl_Sequence.RefreshDataSource(); 
		}

		/// <summary>
		/// Appends one run to the focused row's sample after closing that sample's open run
		/// windows. Its file name continues the numbering, so a sample with two runs gets
		/// &lt;name&gt;_R3.sru.
		/// </summary>
		private void Add_SampleRun_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{

			if(bandedGridView_Sequence.FocusedRowHandle < 0)
			{
				return;
			}

			Sample sample = (Sample)curSampleRunList[bandedGridView_Sequence.FocusedRowHandle].Get_ParentObject("Sample");
			
			
			for(int i = 0; i < sample.sampleRunList.Count; i++)
			{
				SampleRun sampleRun1 =sample.sampleRunList[i];
				if(sampleRun1.sampleRunForm!=null)
				{
					sampleRun1.sampleRunForm.Close();
				}
			}

			gridControl_Sequence.DataSource = null;
			gridControl_Sequence.RefreshDataSource();



			SampleRun sampleRun = new SampleRun(sample.sampleRunList);
			sample.sampleRunList.Add(sampleRun);
			sampleRun.fileName=sample.Name+"_R"+sampleRun.IndexInList_1_Based.ToString()+".sru";
			sampleRun.MemberModified = true;
			
			curSequence.Serialize();
			curSequence.MemberModified=false;



			curSampleRunList=curSequence.getCollectedSampleRunList();
			gridControl_Sequence.DataSource=curSampleRunList;
			gridControl_Sequence.RefreshDataSource(); 

		}

		/// <summary>
		/// Works like Add_Sample but places the new sample at the focused sample's index, pushing
		/// that sample and later ones down. The focused sample's run windows are closed first.
		/// Other samples' files are untouched, because a file name depends only on the sample name
		/// and run index.
		/// </summary>
		private void Insert_Sample_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			if(bandedGridView_Sequence.FocusedRowHandle < 0)
			{
				return;
			}
			Sample copiedSample = (Sample)curSampleRunList[bandedGridView_Sequence.FocusedRowHandle].Get_ParentObject("Sample");
			
			for(int i = 0; i < copiedSample.sampleRunList.Count; i++)
			{
				SampleRun sampleRun = copiedSample.sampleRunList[i];
				if(sampleRun.sampleRunForm!=null)
				{
					sampleRun.sampleRunForm.Close();
				}
			}
			gridControl_Sequence.DataSource=null;
			gridControl_Sequence.RefreshDataSource();
			

			Sample sampleNew= new Sample(curSequence.sampleList);
			
			
			
			
			sampleNew.Name="New";
			bool done = false;
			int count = 1;
			while(!done)
			{
				for(int i = 0 ; i < curSequence.sampleList.Count; i++)
				{
					Sample sample = curSequence.sampleList[i];
					if(sampleNew.Name==sample.Name)
					{
						count++;
						sampleNew.Name= "New"+count;
						break;
					}
					else if (i+1 == curSequence.sampleList.Count && sampleNew.Name != sample.Name)
					{
						done= true;
					}
				}
			}
			curSequence.sampleList.Insert(copiedSample.IndexInList,sampleNew);
			


			for(int i = 0; i < copiedSample.sampleRunList.Count; i++)
			{
				SampleRun sampleRun = new SampleRun(sampleNew.sampleRunList);

				sampleNew.sampleRunList.Add(sampleRun);
				sampleRun.fileName=sampleNew.Name+"_R"+sampleRun.IndexInList_1_Based.ToString()+".sru";

			}
			curSequence.Serialize();
			curSequence.MemberModified=false;

			curSampleRunList=curSequence.getCollectedSampleRunList();
			gridControl_Sequence.DataSource=curSampleRunList;
			gridControl_Sequence.RefreshDataSource(); 
		}

		/// <summary>
		/// Inserts an empty run before the focused run and shifts the later run files up by one on
		/// disk, after closing that sample's run windows.
		/// </summary>
		private void Insert_SampleRun_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{

			if(bandedGridView_Sequence.FocusedRowHandle < 0)
			{
				return;
			}

			Sample sample = (Sample)curSampleRunList[bandedGridView_Sequence.FocusedRowHandle].Get_ParentObject("Sample");
			for(int i = 0; i < sample.sampleRunList.Count; i++)
			{
				if(sample.sampleRunList[i].sampleRunForm!=null)
				{
					sample.sampleRunList[i].sampleRunForm.Close();
				}
			}

			gridControl_Sequence.DataSource = null;
			gridControl_Sequence.RefreshDataSource();

			SampleRun currentSampleRun = curSampleRunList[bandedGridView_Sequence.FocusedRowHandle];
			// The index is read before the insert, so it is the slot the new run takes.
			int currentIndex = currentSampleRun.IndexInList;

			SampleRun sampleRun = new SampleRun(sample.sampleRunList);
			sample.sampleRunList.Insert(currentSampleRun.IndexInList,sampleRun);
			sampleRun.fileName=sample.Name+"_R"+sampleRun.IndexInList_1_Based.ToString()+".sru";
			sampleRun.MemberModified = true;
			// Walks down from the end so each file moves into a slot that is already free. With
			// runs R1–R3 and R2 focused, the new run goes to index 1, then R3 moves to R4 and R2
			// to R3, which frees the R2 name for the new run.
			for(int i = sample.sampleRunList.Count-1; i > currentIndex; i--)
			{
				// accomplish the changing to back.
				string fileString = curSequence.FolderToSaveTo+"\\"+sample.sampleRunList[i].fileName;
				string fileString2 = curSequence.FolderToSaveTo+"\\"+sample.Name+"_R"+(i+1).ToString()+".sru";
				System.IO.File.Copy(fileString , fileString2 , true);
				System.IO.File.Delete(fileString);
				sample.sampleRunList[i].fileName = sample.Name+"_R"+(i+1)+".sru";
				
			}


			curSequence.Serialize();
			curSequence.MemberModified=false;



			curSampleRunList=curSequence.getCollectedSampleRunList();
			gridControl_Sequence.DataSource=curSampleRunList;
			gridControl_Sequence.RefreshDataSource(); 
		}

		private void Delete_Sample_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{

			if(bandedGridView_Sequence.FocusedRowHandle < 0)
			{
				return;
			}
			// The last remaining sample cannot be deleted, so a sequence keeps at least one.
			if(curSequence.sampleList.Count == 1)
			{
				return;
			}



			Sample sample = (Sample)curSampleRunList[bandedGridView_Sequence.FocusedRowHandle].Get_ParentObject("Sample");
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				if(System.Windows.Forms.MessageBox.Show(" 確定要移除樣品？(移除後無法回復)", " 移除確認 ", MessageBoxButtons.YesNo)== System.Windows.Forms.DialogResult.No)
				{
					return;
				}
			}
			else
			{
				if(System.Windows.Forms.MessageBox.Show("Confirm to delete Sample？","Confirm delete", MessageBoxButtons.YesNo)== System.Windows.Forms.DialogResult.No)
				{
					return;
				}
			}
			// Open run windows are closed before their files are deleted.
			for
				(int i = 0; 
				i < sample.sampleRunList.Count; i++)
			{
				SampleRun sampleRun = sample.sampleRunList[i];
				if(sampleRun.sampleRunForm!=null)
				{
					sampleRun.sampleRunForm.Close();
				}
			}
			gridControl_Sequence.DataSource = null;
			gridControl_Sequence.RefreshDataSource();
			// Files are deleted by the <name>_R<n>.sru pattern for n from 1 to the run count, not
			// by each run's stored fileName.
			for(int i = 0; i < sample.sampleRunList.Count;i++)
			{
				string fileString = 
					curSequence.FolderToSaveTo+"\\"
					+sample.Name + "_R"+(i+1).ToString()+".sru";
				System.IO.File.Delete(fileString);
			}
				
			curSequence.sampleList.Remove(sample);
			curSequence.Serialize();
			curSequence.MemberModified=false;


			curSampleRunList=curSequence.getCollectedSampleRunList();
			gridControl_Sequence.DataSource=curSampleRunList;
			gridControl_Sequence.RefreshDataSource(); 
		}

		/// <summary>
		/// Removes the focused run after confirmation, deletes its file and shifts later files down
		/// by one, keeping the numbering contiguous. A sample's only run cannot be removed.
		/// </summary>
		private void Delete_SampleRun_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			if(bandedGridView_Sequence.FocusedRowHandle < 0)
			{
				return;
			}
			SampleRun sampleRun = curSampleRunList[bandedGridView_Sequence.FocusedRowHandle];
			Sample sample = (Sample)sampleRun.Get_ParentObject("Sample");
			if(sample.sampleRunList.Count == 1)
			{
				return;
			}
			if(mainForm.language == MainForm.enum_Language.Chinese_Traditional)
			{
				if(System.Windows.Forms.MessageBox.Show(" 確定要移除樣品？(移除後無法回復)", " 移除確認 ", MessageBoxButtons.YesNo)== System.Windows.Forms.DialogResult.No)
				{
					return;
				}
			}
			else
			{
				if(System.Windows.Forms.MessageBox.Show("Confirm to delete Sample？","Confirm delete", MessageBoxButtons.YesNo)== System.Windows.Forms.DialogResult.No)
				{
					return;
				}
			}
			gridControl_Sequence.DataSource = null;
			gridControl_Sequence.RefreshDataSource();
			if(sampleRun.sampleRunForm!=null)
			{
				sampleRun.sampleRunForm.Close();
			}

			// The index is read before Remove, while it still identifies the run being deleted.
			// The deleted file's name is built from it.
			int currentIndex = sampleRun.IndexInList;
			
			string fileString = curSequence.FolderToSaveTo+"\\"
				+sample.Name+"_R"+(currentIndex+1).ToString()+".sru";
			System.IO.File.Delete(fileString);
			
			
			sample.sampleRunList.Remove(sampleRun);
			// Walks upward so each file lands in a slot that was just freed. With R1–R4 and R2
			// removed, R2's file is deleted, then R3 moves to R2 and R4 to R3.
			for(int i = currentIndex; i < sample.sampleRunList.Count; i++)
			{
				// accomplish the changing to back.
				string fileString2 = 
					curSequence.FolderToSaveTo+"\\"
					+sample.Name+"_R"+(i+1+1)+".sru";
				string fileString3 = curSequence.FolderToSaveTo+"\\"
					+sample.Name+"_R"+(i+1)+".sru";
				System.IO.File.Copy(fileString2 , fileString3 , true);
				System.IO.File.Delete(fileString2);
				sample.sampleRunList[i].fileName = sample.Name+"_R"+(i+1)+".sru";
				
			}


			curSequence.Serialize();
			curSequence.MemberModified=false;



			curSampleRunList=curSequence.getCollectedSampleRunList();
			gridControl_Sequence.DataSource=curSampleRunList;
			gridControl_Sequence.RefreshDataSource(); 
		}

		/// <summary>
		/// Shows an AboutPractice window without blocking this form.
		/// </summary>
		private void AboutPractice_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			AboutPractice aboutForm = 
				new AboutPractice();
			aboutForm.Show();
		}

		/// <summary>
		/// Most recently opened configuration dialog; it is replaced each time the dialog opens.
		/// </summary>
		public SequenceConfigurations_Form sequenceConfigurations_Form = null; 
		/// <summary>
		/// Opens the configuration dialog modally, and only once a sequence exists.
		/// </summary>
		private void SequenceConfigurations_barButtonItem_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			if(curSequence==null)
			{
				return;
			}
			sequenceConfigurations_Form = new SequenceConfigurations_Form(this);
			sequenceConfigurations_Form.ShowDialog();
		}

		/// <summary>
		/// Passes the relative help page path to the xdg-open command, which inherits this
		/// process's working directory.
		/// </summary>
		private void AboutPractice_ItemClick_1(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			System.Diagnostics.Process.Start("xdg-open", "Images/Practice.htm");
		}
	}
}
