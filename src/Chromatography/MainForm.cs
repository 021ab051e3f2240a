/*
 * Main window of the chromatography program: a DevExpress menu bar, a language picker and device
 * start-up. The constructor looks for MP9401 units at up to 12 interface positions and wraps each
 * one in an MP9401 object in deviceList. The devicesLoaded event records whether loading has run:
 * LoadDevice sets it and skips its work while it is set, and UnLoadDevice disconnects the devices,
 * empties deviceList and resets it. On Load the form takes its language from the current UI
 * culture, sets the title, maximizes itself and draws a background image. The menu opens
 * SequenceForm in New or Open mode, and the language combo swaps every caption between Chinese and
 * English.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;
using System.Resources;
using DevExpress.Data;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraGrid.Views.Card;
using DevExpress.XtraGrid;
using DevExpress.XtraBars;
using DevExpress.XtraGrid.Columns;
namespace Practice
{
	/// <summary>
	/// Summary description for MainForm.
	/// </summary>
	public class MainForm : System.Windows.Forms.Form
	{
		// Declaration of win APIs:
		//	for play sound wave file:
		[Flags]
		public enum PlaySoundFlags : int
		{
			SND_SYNC = 0x0000,  // play synchronously (default)
			SND_ASYNC = 0x0001,  // play asynchronously
			SND_NODEFAULT = 0x0002,  // silence (!default) if sound not found
			SND_LOOP = 0x0008,  // loop the sound until next sndPlaySound
			SND_NOSTOP = 0x0010,  // don't stop any currently playing sound
			SND_NOWAIT = 0x00002000, // don't wait if the driver is busy
			SND_FILENAME = 0x00020000, // name is file name
			SND_RESOURCE = 0x00040004, // name is resource name or atom
		}
		[DllImport("winmm.DLL", SetLastError = true)]
		public static extern bool PlaySound(string szSound, IntPtr hMod, PlaySoundFlags flags);

		// Declaration of components:
		private DevExpress.XtraBars.BarManager barManager1;
		private DevExpress.XtraBars.BarDockControl barDockControlTop;
		private DevExpress.XtraBars.BarDockControl barDockControlBottom;
		private DevExpress.XtraBars.BarDockControl barDockControlLeft;
		private DevExpress.XtraBars.BarDockControl barDockControlRight;
		private DevExpress.XtraBars.Bar bar1;
		private DevExpress.XtraBars.BarSubItem barSubItem_File;
		private DevExpress.XtraBars.BarSubItem barSubItem_New;
		private DevExpress.XtraBars.BarButtonItem barButtonItem_NewSequence;
		private DevExpress.XtraBars.BarButtonItem barButtonItem_NewSampleRun;
		private DevExpress.XtraBars.BarSubItem barSubItem_Open;
		private DevExpress.XtraBars.BarButtonItem barButtonItem_OpenSequence;
		private DevExpress.XtraBars.BarButtonItem barButtonItem_OpenSampleRun;
		private DevExpress.XtraBars.BarSubItem barSubItem_System;
		private DevExpress.XtraBars.BarButtonItem barButtonItem_ConfigureInstrumentDevices;
		private DevExpress.XtraBars.BarStaticItem barStaticItem_Language;
		private DevExpress.XtraBars.BarEditItem barEditItem_Language;
		private DevExpress.XtraEditors.Repository.RepositoryItemComboBox repositoryItemComboBox1;
		private DevExpress.XtraBars.BarButtonItem barButtonItem_AboutPractice;
		private System.ComponentModel.Container components = null;

		// Declaration of fields:
		public DeviceList deviceList = null;
		public Used_DeviceList used_DeviceList = null;
		public ManualResetEvent devicesLoaded = null;
		public string systemDirectory = "";
		/// <summary>
		/// Starts as Chinese_Traditional until MainForm_Load picks from the culture; the language
		/// combo holds these enum values, and EditValueChanged casts EditValue back to this type.
		/// </summary>
		public enum enum_Language {Chinese_Traditional, English} public enum_Language language = enum_Language.Chinese_Traditional;
		/// <summary>
		/// Window title text, set on Load and on each language switch, then copied into Text.
		/// </summary>
		public string textBase = "";
		/// <summary>
		/// Replaces the designer's repositoryItemComboBox1 as the language editor in MainForm_Load;
		/// EditValueChanged reads its Items, so it is null until Load has run.
		/// </summary>
		public DevExpress.XtraEditors.Repository.RepositoryItemComboBox repositoryItemComboBox_Language = null;

		// Constructors:
		public MainForm()
		{
			InitializeComponent();
			// determine the system directory:
			systemDirectory = Directory.GetCurrentDirectory(); // no '\' in the end;

			// Created unsignaled so the check below fails on the first pass and LoadDevice runs;
			// deviceList must exist first because LoadDevice adds to it, and LoadDevice replaces
			// used_DeviceList.
			devicesLoaded = new ManualResetEvent(false);
			deviceList = new DeviceList(this);
			used_DeviceList = new Used_DeviceList(this);
			// A zero timeout polls the event without blocking.
			if(!devicesLoaded.WaitOne(0, true))
			{
				LoadDevice();
			}
		}

		// Handling of components:
		// Clean up any resources being used.
		protected override void Dispose(bool disposing)
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code

		// Required method for Designer support - do not modify the contents of this method with the code editor.
		private void InitializeComponent()
		{
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(Practice.MainForm));
			this.barManager1 = new DevExpress.XtraBars.BarManager();
			this.bar1 = new DevExpress.XtraBars.Bar();
			this.barSubItem_File = new DevExpress.XtraBars.BarSubItem();
			this.barSubItem_Open = new DevExpress.XtraBars.BarSubItem();
			this.barButtonItem_OpenSequence = new DevExpress.XtraBars.BarButtonItem();
			this.barButtonItem_OpenSampleRun = new DevExpress.XtraBars.BarButtonItem();
			this.barSubItem_New = new DevExpress.XtraBars.BarSubItem();
			this.barButtonItem_NewSequence = new DevExpress.XtraBars.BarButtonItem();
			this.barButtonItem_NewSampleRun = new DevExpress.XtraBars.BarButtonItem();
			this.barSubItem_System = new DevExpress.XtraBars.BarSubItem();
			this.barButtonItem_ConfigureInstrumentDevices = new DevExpress.XtraBars.BarButtonItem();
			this.barStaticItem_Language = new DevExpress.XtraBars.BarStaticItem();
			this.barEditItem_Language = new DevExpress.XtraBars.BarEditItem();
			this.repositoryItemComboBox1 = new DevExpress.XtraEditors.Repository.RepositoryItemComboBox();
			this.barDockControlTop = new DevExpress.XtraBars.BarDockControl();
			this.barDockControlBottom = new DevExpress.XtraBars.BarDockControl();
			this.barDockControlLeft = new DevExpress.XtraBars.BarDockControl();
			this.barDockControlRight = new DevExpress.XtraBars.BarDockControl();
			this.barButtonItem_AboutPractice = new DevExpress.XtraBars.BarButtonItem();
			((System.ComponentModel.ISupportInitialize)(this.barManager1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemComboBox1)).BeginInit();
			this.SuspendLayout();
			// 
			// barManager1
			// 
			this.barManager1.Bars.AddRange(new DevExpress.XtraBars.Bar[] {
																			 this.bar1});
			this.barManager1.DockControls.Add(this.barDockControlTop);
			this.barManager1.DockControls.Add(this.barDockControlBottom);
			this.barManager1.DockControls.Add(this.barDockControlLeft);
			this.barManager1.DockControls.Add(this.barDockControlRight);
			this.barManager1.Form = this;
			this.barManager1.Items.AddRange(new DevExpress.XtraBars.BarItem[] {
																				  this.barSubItem_File,
																				  this.barSubItem_New,
																				  this.barButtonItem_NewSequence,
																				  this.barButtonItem_NewSampleRun,
																				  this.barSubItem_Open,
																				  this.barButtonItem_OpenSequence,
																				  this.barButtonItem_OpenSampleRun,
																				  this.barSubItem_System,
																				  this.barButtonItem_ConfigureInstrumentDevices,
																				  this.barStaticItem_Language,
																				  this.barEditItem_Language,
																				  this.barButtonItem_AboutPractice});
			this.barManager1.MainMenu = this.bar1;
			this.barManager1.MaxItemId = 13;
			this.barManager1.RepositoryItems.AddRange(new DevExpress.XtraEditors.Repository.RepositoryItem[] {
																												this.repositoryItemComboBox1});
			// 
			// bar1
			// 
			this.bar1.Appearance.Font = new System.Drawing.Font("Tahoma", 15.75F);
			this.bar1.Appearance.Options.UseFont = true;
			this.bar1.BarName = "Custom 1";
			this.bar1.DockCol = 0;
			this.bar1.DockRow = 0;
			this.bar1.DockStyle = DevExpress.XtraBars.BarDockStyle.Top;
			this.bar1.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
																							  new DevExpress.XtraBars.LinkPersistInfo(this.barSubItem_File),
																							  new DevExpress.XtraBars.LinkPersistInfo(this.barSubItem_System),
																							  new DevExpress.XtraBars.LinkPersistInfo(this.barStaticItem_Language),
																							  new DevExpress.XtraBars.LinkPersistInfo(DevExpress.XtraBars.BarLinkUserDefines.Width, this.barEditItem_Language, "", false, true, true, 185),
																							  new DevExpress.XtraBars.LinkPersistInfo(this.barButtonItem_AboutPractice)});
			this.bar1.OptionsBar.MultiLine = true;
			this.bar1.OptionsBar.UseWholeRow = true;
			this.bar1.Text = "Custom 1";
			// 
			// barSubItem_File
			// 
			this.barSubItem_File.Caption = "檔案";
			this.barSubItem_File.Id = 0;
			this.barSubItem_File.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
																										 new DevExpress.XtraBars.LinkPersistInfo(this.barSubItem_Open),
																										 new DevExpress.XtraBars.LinkPersistInfo(this.barSubItem_New)});
			this.barSubItem_File.Name = "barSubItem_File";
			// 
			// barSubItem_Open
			// 
			this.barSubItem_Open.Caption = "開啟";
			this.barSubItem_Open.Id = 4;
			this.barSubItem_Open.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
																										 new DevExpress.XtraBars.LinkPersistInfo(this.barButtonItem_OpenSequence),
																										 new DevExpress.XtraBars.LinkPersistInfo(this.barButtonItem_OpenSampleRun)});
			this.barSubItem_Open.Name = "barSubItem_Open";
			this.barSubItem_Open.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(136)));
			this.barSubItem_Open.UseOwnFont = true;
			// 
			// barButtonItem_OpenSequence
			// 
			this.barButtonItem_OpenSequence.Caption = "樣品序列";
			this.barButtonItem_OpenSequence.Id = 5;
			this.barButtonItem_OpenSequence.Name = "barButtonItem_OpenSequence";
			this.barButtonItem_OpenSequence.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(136)));
			this.barButtonItem_OpenSequence.UseOwnFont = true;
			this.barButtonItem_OpenSequence.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.barButtonItem_OpenSequence_ItemClick);
			// 
			// barButtonItem_OpenSampleRun
			// 
			this.barButtonItem_OpenSampleRun.Caption = "樣品測試";
			this.barButtonItem_OpenSampleRun.Id = 6;
			this.barButtonItem_OpenSampleRun.Name = "barButtonItem_OpenSampleRun";
			this.barButtonItem_OpenSampleRun.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(136)));
			this.barButtonItem_OpenSampleRun.UseOwnFont = true;
			this.barButtonItem_OpenSampleRun.Visibility = DevExpress.XtraBars.BarItemVisibility.Never;
			// 
			// barSubItem_New
			// 
			this.barSubItem_New.Caption = "新增";
			this.barSubItem_New.Id = 1;
			this.barSubItem_New.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
																										 new DevExpress.XtraBars.LinkPersistInfo(this.barButtonItem_NewSequence),
																										 new DevExpress.XtraBars.LinkPersistInfo(this.barButtonItem_NewSampleRun)});
			this.barSubItem_New.Name = "barSubItem_New";
			this.barSubItem_New.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(136)));
			this.barSubItem_New.UseOwnFont = true;
			// 
			// barButtonItem_NewSequence
			// 
			this.barButtonItem_NewSequence.Caption = "樣品序列";
			this.barButtonItem_NewSequence.Id = 2;
			this.barButtonItem_NewSequence.Name = "barButtonItem_NewSequence";
			this.barButtonItem_NewSequence.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(136)));
			this.barButtonItem_NewSequence.UseOwnFont = true;
			this.barButtonItem_NewSequence.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.barButtonItem_NewSequence_ItemClick);
			// 
			// barButtonItem_NewSampleRun
			// 
			this.barButtonItem_NewSampleRun.Caption = "樣品測試";
			this.barButtonItem_NewSampleRun.Id = 3;
			this.barButtonItem_NewSampleRun.Name = "barButtonItem_NewSampleRun";
			this.barButtonItem_NewSampleRun.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(136)));
			this.barButtonItem_NewSampleRun.UseOwnFont = true;
			this.barButtonItem_NewSampleRun.Visibility = DevExpress.XtraBars.BarItemVisibility.Never;
			// 
			// barSubItem_System
			// 
			this.barSubItem_System.Caption = "系統";
			this.barSubItem_System.Id = 7;
			this.barSubItem_System.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
																										   new DevExpress.XtraBars.LinkPersistInfo(this.barButtonItem_ConfigureInstrumentDevices)});
			this.barSubItem_System.Name = "barSubItem_System";
			// 
			// barButtonItem_ConfigureInstrumentDevices
			// 
			this.barButtonItem_ConfigureInstrumentDevices.Caption = "設定儀器連接組態";
			this.barButtonItem_ConfigureInstrumentDevices.Id = 8;
			this.barButtonItem_ConfigureInstrumentDevices.Name = "barButtonItem_ConfigureInstrumentDevices";
			this.barButtonItem_ConfigureInstrumentDevices.OwnFont = new System.Drawing.Font("PMingLiU", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(136)));
			this.barButtonItem_ConfigureInstrumentDevices.UseOwnFont = true;
			this.barButtonItem_ConfigureInstrumentDevices.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.barButtonItem_ConfigureInstrumentDevices_ItemClick);
			// 
			// barStaticItem_Language
			// 
			this.barStaticItem_Language.Caption = "Language";
			this.barStaticItem_Language.Id = 10;
			this.barStaticItem_Language.Name = "barStaticItem_Language";
			this.barStaticItem_Language.TextAlignment = System.Drawing.StringAlignment.Near;
			// 
			// barEditItem_Language
			// 
			this.barEditItem_Language.Caption = "Language";
			this.barEditItem_Language.Edit = this.repositoryItemComboBox1;
			this.barEditItem_Language.Id = 11;
			this.barEditItem_Language.Name = "barEditItem_Language";
			this.barEditItem_Language.EditValueChanged += new System.EventHandler(this.barEditItem_Language_EditValueChanged);
			// 
			// repositoryItemComboBox1
			// 
			this.repositoryItemComboBox1.AutoHeight = false;
			this.repositoryItemComboBox1.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] {
																												 new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)});
			this.repositoryItemComboBox1.Name = "repositoryItemComboBox1";
			// 
			// barButtonItem_AboutPractice
			// 
			this.barButtonItem_AboutPractice.Caption = "Support";
			this.barButtonItem_AboutPractice.Id = 12;
			this.barButtonItem_AboutPractice.Name = "barButtonItem_AboutPractice";
			this.barButtonItem_AboutPractice.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.barButtonItem_AboutPractice_ItemClick);
			// 
			// MainForm
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 15);
			this.ClientSize = new System.Drawing.Size(560, 350);
			this.Controls.Add(this.barDockControlLeft);
			this.Controls.Add(this.barDockControlRight);
			this.Controls.Add(this.barDockControlBottom);
			this.Controls.Add(this.barDockControlTop);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Name = "MainForm";
			this.Text = "MainForm";
			this.Closing += new System.ComponentModel.CancelEventHandler(this.MainForm_Closing);
			this.Load += new System.EventHandler(this.MainForm_Load);
			((System.ComponentModel.ISupportInitialize)(this.barManager1)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemComboBox1)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Returns true at once if the event is already set; otherwise it detects devices, builds
		/// one MP9401 per detected entry and reports false when none was found or any one has
		/// hDevice -1.
		/// </summary>
		public bool LoadDevice()
		{
			if(devicesLoaded.WaitOne(0, true)) return true;
			
			// search available devices:
			Used_DeviceList temp = SearchAvailableDevice();
			used_DeviceList = temp;

			// allocate 到某一 device 的 class object 中去;
			for(int i = 0; i < used_DeviceList.Count; i++)
			{
				Device.enum_DeviceType type = used_DeviceList[i].expectedDeviceType;
				if(type == Device.enum_DeviceType.MP9401)
				{
					MP9401 mP9401 = new MP9401(deviceList, used_DeviceList[i]);
					mP9401.Name = "MP9401_0";
					deviceList.Add(mP9401);
				}
			}
			// Set before the status check, so a load with a bad or missing device still counts as
			// done; later calls return true without searching again until UnLoadDevice resets the
			// event.
			devicesLoaded.Set();

			// No detected device gives false, but the event stays set.
			if(used_DeviceList.Count == 0) return false;

			// check the loading status:
			for(int i = 0; i < used_DeviceList.Count; i++)
			{
				// Pairs deviceList[i] with used_DeviceList[i], so it relies on deviceList holding
				// one object per detected entry in the same order; the first -1 ends the check.
				if((deviceList[i].hDevice == -1))
				{
					return false; // just one device is bad to return false;
				}
			}
			return true;
		}
		public bool UnLoadDevice()
		{
			if(devicesLoaded.SafeWaitHandle.DangerousGetHandle() == new System.IntPtr(-1)) return true;

			for(int i = 0; i < deviceList.Count; i++)
			{
				// Matches on the runtime class name equal to the enum text "MP9401", so only
				// objects of exactly that class are disconnected.
				if(deviceList[i].GetType().Name == Device.enum_DeviceType.MP9401.ToString())
				{
					((MP9401)(deviceList[i])).DisConnect();
				}
			}
			deviceList.Clear();
			// Resetting lets the next LoadDevice search again; used_DeviceList keeps its old
			// entries until that call replaces it.
			devicesLoaded.Reset();
			return true;
		}
		/// <summary>
		/// Probes positions 0 to 11, and each position that answers becomes an MP9401 entry of
		/// subtype ch2_24bit carrying that position; hits at 3 and 7 give two entries with
		/// PCInterfacePos 3 and 7, in that order.
		/// </summary>
		public Used_DeviceList SearchAvailableDevice()
		{
			Used_DeviceList detected_DeviceList = new Used_DeviceList(null);

			for(int i = 0; i < 12; i++)
			{
				if(MP9401.ExistanceAndAvailable(i))
				{
					Used_Device dev = new Used_Device(detected_DeviceList, Device.enum_DeviceType.MP9401, MP9401.enum_SubType.ch2_24bit);
					dev.PCInterfacePos = i;
					detected_DeviceList.Add(dev);
				}
			}
			// Both paths return the same list, which is empty when no position answers and is
			// never null.
			if(detected_DeviceList.Count > 0)
			{
				return detected_DeviceList;
			}

			return detected_DeviceList;
		}

		private void MainForm_Load(object sender, System.EventArgs e)
		{
			repositoryItemComboBox_Language = new DevExpress.XtraEditors.Repository.RepositoryItemComboBox();
			repositoryItemComboBox_Language.Items.Clear();
			repositoryItemComboBox_Language.Items.Add(MainForm.enum_Language.Chinese_Traditional);
			repositoryItemComboBox_Language.Items.Add(MainForm.enum_Language.English);
			barEditItem_Language.Edit = repositoryItemComboBox_Language;
			// Exact match on the English culture name, so any other culture, other Chinese
			// variants included, gets English; only the title changes here, and the menu keeps its
			// designer Chinese captions until the combo is changed.
			if(CultureInfo.CurrentUICulture.EnglishName == "Chinese (Taiwan)")
			{
				language = MainForm.enum_Language.Chinese_Traditional;
				textBase = "OBVENOR 通用層析圖訊號接收及數據運算系統 練習版: Practice 1.3";
			}
			else
			{
				language = MainForm.enum_Language.English;
				textBase = "OBVENOR Generic Chromatography Data System: Practice 1.3";
			}

			// set this Main UI as full screen:
			WindowState = FormWindowState.Maximized;
			this.Text = textBase;
			// Needs Images/Practice.jpg under the directory read in the constructor;
			// Image.FromFile throws if the file is absent.
			System.Drawing.Image returnImage = System.Drawing.Image.FromFile(systemDirectory + "/Images/Practice.jpg");
			// Copies the image into a new bitmap sized to the current client area, so the
			// file-backed image can be disposed at once.
			System.Drawing.Bitmap returnImage2 = new System.Drawing.Bitmap(returnImage, this.ClientSize.Width, this.ClientSize.Height);
			returnImage.Dispose();
			this.BackgroundImage = returnImage2;
		}

		private void barButtonItem_NewSequence_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			SequenceForm sequenceForm = new SequenceForm(this, Practice.SequenceForm.enum_OpenOrNew.New);
			sequenceForm.Show();
			// Show returns without waiting for the form, so this reads the flag right after the
			// form opens and disposes the form here if it asked for that.
			if(sequenceForm.askedToBeDisposed ==  true) sequenceForm.Dispose();
			return;
		}

		private void barButtonItem_OpenSequence_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			SequenceForm sequenceForm = new SequenceForm(this, Practice.SequenceForm.enum_OpenOrNew.Open);
			sequenceForm.Show();
			if(sequenceForm.askedToBeDisposed ==  true) sequenceForm.Dispose();
			return;
		}

		private void barButtonItem_ConfigureInstrumentDevices_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			return;
		}

		private void MainForm_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
		}

		private void barEditItem_Language_EditValueChanged(object sender, System.EventArgs e)
		{
			// Values outside the combo's items, such as typed text, are rejected: the current
			// language is restored and a message is shown in that language.
			if(repositoryItemComboBox_Language.Items.Contains(barEditItem_Language.EditValue) == false)
			{
				barEditItem_Language.EditValue = language;
				if(language == MainForm.enum_Language.Chinese_Traditional)
				{
					MessageBox.Show("無效數值");
				}
				else
				{
					MessageBox.Show("invalid value");
				}
				return;
			}

			// The cast holds because the check above allowed only the enum values added in
			// MainForm_Load.
			language = (MainForm.enum_Language)(barEditItem_Language.EditValue);
			if(language == MainForm.enum_Language.Chinese_Traditional)
			{
				this.barSubItem_File.Caption = "檔案";
				this.barSubItem_New.Caption = "新增";
				this.barButtonItem_NewSequence.Caption = "樣品序列";
				this.barButtonItem_NewSampleRun.Caption = "樣品測試";
				this.barSubItem_Open.Caption = "開啟";
				this.barButtonItem_OpenSequence.Caption = "樣品序列";
				this.barButtonItem_OpenSampleRun.Caption = "樣品測試";
				this.barSubItem_System.Caption = "系統";
				this.barButtonItem_ConfigureInstrumentDevices.Caption = "設定儀器連接組態";
				textBase = "OBVENOR 通用層析圖訊號接收及數據運算系統 練習版: Practice 1.3";
			}
			else
			{
				this.barSubItem_File.Caption = "File";
				this.barSubItem_New.Caption = "New";
				this.barButtonItem_NewSequence.Caption = "Sample Sequence";
				this.barButtonItem_NewSampleRun.Caption = "Sample Run";
				this.barSubItem_Open.Caption = "Open";
				this.barButtonItem_OpenSequence.Caption = "Sample Sequence";
				this.barButtonItem_OpenSampleRun.Caption = "Sample Run";
				this.barSubItem_System.Caption = "System";
				this.barButtonItem_ConfigureInstrumentDevices.Caption = "Configure Instrument Devices";
				textBase = "OBVENOR Generic Chromatography Data System: Practice 1.3";
			}
			this.Text = textBase;
		}

		private void barButtonItem_AboutPractice_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
		{
			// The page opens with the desktop's opener for .htm files.
			System.Diagnostics.Process.Start("xdg-open", "Images/Practice.htm");// relative to this.systemDirectory;
		}
	}
}
