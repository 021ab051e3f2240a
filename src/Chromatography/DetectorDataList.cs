/*
 * Holds the detectors of one sample run and drives an acquisition run for them. StartToRun is the
 * worker routine. It checks the configured device positions and clears old data. It then starts
 * StartToRun_DI on a second thread to poll a digital input for the start signal. After that it
 * loops, reading analog values into each detector's point list until StopToRun or the run-time
 * timer resets isNotAskedToStop. When the loop ends it runs peak identification on each detector,
 * saves the run and updates the forms, mostly through BeginInvoke. The tobeExclusivelyUsed mutex
 * guards the detector lists while they change, and Serialize and DeSerialize write and read the
 * list in one fixed order.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;// for INotifyPropertyChanged, PropertyChangedEventHandler}
using System.Windows.Forms;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Runtime.Serialization.Formatters.Binary;
using DataObject;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraEditors.Popup;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.BandedGrid;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Docking;
using DevExpress.XtraTab;
using OrtecMCB;

namespace Practice
{
    /// <summary>
    /// Each element is a DetectorData; the list also carries run header text and the threads,
    /// events and timer a running acquisition uses, and only the header text, usage, dateTimeRun
    /// and the detectors are written by Serialize.
    /// </summary>
    [Serializable]
    public class DetectorDataList :CC_CollectionBase, DevExpress.Data.IXtraListNotify
    {
        #region Definitions
        /// <summary>
        /// Only written and read by Serialize and DeSerialize in this class; nothing here branches
        /// on it.
        /// </summary>
        public enum enum_Usage{AvailableDevices, DataSavedInFile}
        /// <summary>
        /// Null when no SampleRun ancestor exists; the constructor then skips
        /// InitialDisplayedRanges, while StartToRun dereferences it and so needs one.
        /// </summary>
        public SampleRun sampleRun=null;
        public bool isParametersChanged_CopyedTo_curDetectorDataList = true;
        public enum_Usage usage=enum_Usage.AvailableDevices;
        public string title = "SampleRun";
        public string content = "OtO Spectrum";
        public string operater = "";
        public string remark = "";
        /// <summary>
        /// Set to the time of the start signal in StartToRun and used there as the zero point of
        /// the run length stored in sampleRun.timeRun.
        /// </summary>
        public System.DateTime dateTimeRun = System.DateTime.Now;
        /// <summary>
        /// Guards the detectors' point and peak lists while StartToRun clears or fills them; a
        /// Mutex is owned by the thread that waits on it, so each WaitOne must be paired with
        /// ReleaseMutex on that same thread.
        /// </summary>
        public System.Threading.Mutex tobeExclusivelyUsed = new Mutex();
        /// <summary>
        /// Created signalled; StartToRun sets it again before acquiring, and no code here resets
        /// it.
        /// </summary>
        public System.Threading.ManualResetEvent useDynamicRangesWhenCollectingData = new ManualResetEvent(true);


        /// <summary>
        /// Thread running StartToRun_DI, created afresh at highest priority on each StartToRun.
        /// </summary>
        public System.Threading.Thread startToRun_DI = null;   
        /// <summary>
        /// Written true by StartToRun_DI when the input reads 0, and cleared by StartToRun's loop
        /// once it has acted on the start signal.
        /// </summary>
        public bool isTriggered = false; 
        /// <summary>
        /// Set back to null when StartToRun returns, whether it stops early or completes.
        /// </summary>
        public System.Threading.Thread startToRun = null;
        /// <summary>
        /// Signalled means the run may continue: both polling loops test it with WaitOne(0, true),
        /// which returns at once, and leave once StopToRun resets it.
        /// </summary>
        public System.Threading.ManualResetEvent isNotAskedToStop = new System.Threading.ManualResetEvent(true);
        /// <summary>
        /// One-shot timer created per run; its interval is sampleRun.RunTime minutes in
        /// milliseconds, e.g. RunTime 5 gives 5*1000*60 = 300000 ms, and its Elapsed handler calls
        /// StopToRun.
        /// </summary>
        public System.Timers.Timer runTimeTimer=null;
        #endregion Definitions
        /// <summary>
        /// Ancestors are found by class name through Get_ParentObject, so the SampleRun found may
        /// be the direct parent or any object further up.
        /// </summary>
        public DetectorDataList(object parent):base(parent)
        {
            SequenceForm sequenceForm = (SequenceForm)Get_ParentObject("SequenceForm");
            sampleRun = (SampleRun)Get_ParentObject("SampleRun");//sampleRun==null表所此DetectorDataList 是 olbalMeasuringConditions物件的detectorDataList成員

            // Every new list begins with one detector; DeSerialize clears it before reading the
            // saved ones.
            DetectorData detectorData = new DetectorData(this, 1);
            Add(detectorData);

            if (sampleRun != null)
            {
                InitialDisplayedRanges();
            }
            
        }
        /// <summary>
        /// Writes the base data first, then the header fields, the detector count and each
        /// detector; DeSerialize reads in exactly this order, so a new field must go in the same
        /// place in both.
        /// </summary>
        public override void Serialize(Stream stream, IFormatter formatter)
        {
            base.Serialize(stream, formatter);
            
            formatter.Serialize(stream, usage );
            formatter.Serialize(stream, title);
            formatter.Serialize(stream, content);
            formatter.Serialize(stream, operater);
            formatter.Serialize(stream, remark);
            formatter.Serialize(stream, dateTimeRun);
            formatter.Serialize(stream, Count);
            for (int i = 0; i < Count; i++)
            {
                this[i].Serialize(stream, formatter);//DetectionDeviceConfigure
            }

        }
        /// <summary>
        /// Clears the list before reading, so the constructor's default detector is discarded and
        /// the stored count alone decides how many detectors exist; a count of 0 leaves the list
        /// empty.
        /// </summary>
        public bool DeSerialize(Stream stream, IFormatter formatter)
        {
            base.DeSerialize(stream, formatter);
            
            usage = (enum_Usage)formatter.Deserialize(stream);
            title = (string)formatter.Deserialize(stream);
            content = (string)formatter.Deserialize(stream);
            operater = (string)formatter.Deserialize(stream);
            remark = (string)formatter.Deserialize(stream);
            dateTimeRun = (System.DateTime)formatter.Deserialize(stream);
            int j;
            Clear();
            for (j = ((int)formatter.Deserialize(stream)) ; j > 0; j--)
            {
                // The detector is added before it reads its own data, so it already has this list
                // as owner; this[Count - 1] is the one just added.
                Add(new DetectorData(this));
                this[this.Count - 1].DeSerialize(stream, formatter);                
            }
            // Add and Clear set the flag to true, so it is cleared last to mark the freshly loaded
            // list as unmodified.
            MemberModified = false;
            return true;
        }
        /// <summary>
        /// Returns the smallest of the detectors' minimum times, or -1 for an empty list; e.g.
        /// minima 0.5 and 0.2 give 0.2. The first detector seeds the result so the initial -1 is
        /// never compared with real times.
        /// </summary>
        public float GetMinimumTime()
        {
            float curTime=-1, retTime=-1;
            for (int i = 0; i < Count; i++)
            {
                curTime = this[i].detectorPointList.GetMinimumTime();
                if (i == 0)
                {
                    retTime = curTime;
                }
                else
                {
                    if (curTime < retTime)
                    {
                        retTime = curTime;
                    }
                }
            }
            return retTime;
        }
        /// <summary>
        /// Same scheme as GetMinimumTime but keeps the largest maximum; also -1 for an empty list.
        /// </summary>
        public float GetMaximumTime()
        {
            float curTime = -1, retTime = -1;
            for (int i = 0; i < Count; i++)
            {
                curTime = this[i].detectorPointList.GetMaximumTime();
                if (i == 0)
                {
                    retTime = curTime;
                }
                else
                {
                    if (curTime > retTime)
                    {
                        retTime = curTime;
                    }
                }
            }
            return retTime;
        }
        #region InitialDisplayedRanges
        /// <summary>
        /// Resets each detector's displayed ranges, passing null; called at construction when a
        /// SampleRun exists and again when the start signal arrives.
        /// </summary>
        public void InitialDisplayedRanges()
        {
            for (int i = 0; i < this.Count; i++)
            {
                this[i].InitialDisplayedRanges(null);
            }
        }
        #endregion


        #region Update_displayedCurveList
        public void Update_displayedCurveList()
        {
            for (int i = 0; i < Count; i++)
            {
                this[i].Update_displayedCurveList();
            }
        }
        #endregion
        #region DisposeZommingAndLabeledControls
        public void DisposeZommingAndScrollingControls()
        {
            for (int i = 0; i < Count; i++)
            {
                this[i].displayedCurveList.DisposeZommingAndScrollingControls();                
            }
        }
        #endregion




        #region Define Collection Class Specific Methods
        /// <summary>
        /// Backing delegate of the ListChanged event, invoked through OnRecordChanged.
        /// </summary>
        private System.ComponentModel.ListChangedEventHandler onListChanged;
        /// <summary>
        /// Runs after an item enters the list: a DetectorData gets this list as OwnerList,
        /// listeners receive ItemAdded with its index, and the list is marked modified.
        /// </summary>
        protected override void OnInsertComplete(int index, object value)
        {
            base.OnInsertComplete(index, value);
            DetectorData detectorData = value as DetectorData;
            if (detectorData != null)
                detectorData.OwnerList = this;
            this.OnRecordChanged(new ListChangedEventArgs(ListChangedType.ItemAdded, index));
            MemberModified = true;
        }
        /// <summary>
        /// Listeners receive ItemDeleted with the removed item's former index.
        /// </summary>
        protected override void OnRemoveComplete(int index, object value)
        {
            base.OnRemoveComplete(index, value);
            this.OnRecordChanged(new ListChangedEventArgs(ListChangedType.ItemDeleted, index));
            MemberModified = true;
        }
        /// <summary>
        /// Does nothing when no handler is attached.
        /// </summary>
        protected internal void OnRecordChanged(ListChangedEventArgs e)
        {
            if (onListChanged != null)
            {
                this.onListChanged(this, e);
            }
        }
        /// <summary>
        /// Marks the list modified and returns the new item's index.
        /// </summary>
        public int Add(DetectorData detectorData)
        {
            MemberModified = true;
            return List.Add(detectorData);
        }
        public bool Contains(DetectorData detectorData)
        {
            return List.Contains(detectorData);
        }
        public void Remove(DetectorData detectorData)
        {
            List.Remove(detectorData);
            MemberModified = true;
        }
        public void Clear()
        {
            List.Clear();
            MemberModified = true;
        }
        public void Insert(int index, DetectorData detectorData)
        {
            List.Insert(index, detectorData);
            MemberModified = true;
        }
        public int IndexOf(Object value)
        {
            return List.IndexOf(value);
        }
        public DetectorData this[int index]
        {
            get { return (DetectorData)List[index]; }
            set{ List[index] = value;}
        }
        /// <summary>
        /// Returns the detector after the given one, or null when it is last or not in the list;
        /// e.g. with 3 detectors, the one at index 2 gives null.
        /// </summary>
        public DetectorData NextDetectorData(DetectorData detectorData)
        {
            int idx = IndexOf(detectorData);
            if (idx >= 0 && idx + 1 < Count)
                return this[idx + 1];
            return null;
        }
        /// <summary>
        /// Returns null for the first detector and for one not in the list, since IndexOf then
        /// gives -1 and -1 - 1 is below 0.
        /// </summary>
        public DetectorData PreviousDetectorData(DetectorData detectorData)
        {
            int idx = IndexOf(detectorData);
            if (idx - 1 >= 0)
                return this[idx - 1];
            return null;
        }
        #endregion
        #region Implement Interface Method
        // Summary:
        //     Occurs when the list changes or an item in the list changes.
        public event System.ComponentModel.ListChangedEventHandler ListChanged
        {
            // Synchronized accessors lock on this instance, so subscriptions made from different
            // threads at once do not lose handlers.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                onListChanged += (ListChangedEventHandler)value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                onListChanged -= (ListChangedEventHandler)value;
            }
        }

        #endregion Implement Interface Method
        #region Start and Stop
        /// <summary>
        /// 設一thread (startToRun_DI) 來監視 DI port, 發現有啟動訊號來臨時,則
        /// 設 isTriggered = true, 使StartToRun()內之while() loop可離開此loop
        /// </summary>
        public void StartToRun_DI()
        {
            // The MainForm comes from the sequence form in sequence mode and otherwise from the
            // parent chain; only its deviceList is used here.
            SequenceForm sequenceForm = (SequenceForm)Get_ParentObject("SequenceForm");
            MainForm mainForm = null;
            if (sequenceForm != null)
            {
                mainForm = sequenceForm.mainForm;
            }
            else
            {
                mainForm = (MainForm)Get_ParentObject("MainForm");
            }

            // The start input is read on the first detector's device and channel alone, so the
            // list must hold at least one detector.
            Device device = mainForm.deviceList[this[0].pCInterfacePos];
            int value=-1;
            // Two reads are made and discarded before isTriggered is cleared, so neither can count
            // as a start signal.
            value = device.GetDI(this[0].deviceChannel);
            value = device.GetDI(this[0].deviceChannel);
            
            isTriggered = false;
            // Polls every 5 ms until the input reads 0, which is taken as the start signal, or
            // until StopToRun resets isNotAskedToStop; in the second case isTriggered stays false.
            while (this.isNotAskedToStop.WaitOne(0, true))
            {
                value = device.GetDI(this[0].deviceChannel);
                if (value == 0)
                {
                    isTriggered = true;
                    break;
                }
                else
                {
                    System.Threading.Thread.Sleep(5);//毫秒
                }

            }
        }//public void StartToRun_DI()
        /// <summary>
        /// Fires once, since AutoReset is false, and ends the run just as a manual stop would.
        /// </summary>
        private void runTimeTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            StopToRun();
        }
        /// <summary>
        /// Resets detector settings that point past the current hardware: a device position at or
        /// beyond deviceList.Count resets position and channel to 0, and a channel at or beyond the
        /// device's availableChannels resets the channel to 0. E.g. with two devices,
        /// pCInterfacePos 3 becomes 0. Returns true when anything was reset.
        /// </summary>
        public bool CheckToUpdateConfiguredDevices()
        {
            SampleRun thisSampleRun = (SampleRun)Get_ParentObject("SampleRun");
            // Paired with CheckToReleaseFromFile just before returning.
            thisSampleRun.CheckToLoadedFormFile();
            SequenceForm sequenceForm = (SequenceForm)Get_ParentObject("SequenceForm");
            MainForm mainForm = null;
            if (sequenceForm != null)
            {
                mainForm = sequenceForm.mainForm;
            }
            else
            {
                mainForm = (MainForm)Get_ParentObject("MainForm");
            }

            bool deviceQuantityChanged =false;
            tobeExclusivelyUsed.WaitOne();
            for (int i = 0; i < this.Count; i++)
            {
                DetectorData thisDetectorData = this[i];
                if (thisDetectorData.pCInterfacePos >= mainForm.deviceList.Count)
                {
                    thisDetectorData.pCInterfacePos = 0;
                    thisDetectorData.deviceChannel = 0;
                    deviceQuantityChanged = true;
                    continue;                    
                }
                Device device = mainForm.deviceList[thisDetectorData.pCInterfacePos];
                if (thisDetectorData.deviceChannel >= device.availableChannels)
                {
                    thisDetectorData.deviceChannel = 0;
                    deviceQuantityChanged = true;
                }
            }
            tobeExclusivelyUsed.ReleaseMutex();
            // The form refresh is queued with BeginInvoke because this runs on the acquisition
            // thread, not the UI thread.
            if (deviceQuantityChanged && thisSampleRun.sampleRunForm != null)
            {
                thisSampleRun.sampleRunForm.BeginInvoke (thisSampleRun.sampleRunForm.update_Contents_Delegate);

            }
            thisSampleRun.CheckToReleaseFromFile();
            return deviceQuantityChanged;
        }
        /// <summary>
        /// Runs on a worker thread: waits for the start signal, samples every detector until
        /// stopped, then identifies peaks and saves the run.
        /// </summary>
        public void StartToRun()
        {
            int ii,kk;

            Sample sample = (Sample)Get_ParentObject("Sample");//對一般sampleRun, sample==null
            SequenceForm sequenceForm = (SequenceForm)Get_ParentObject("SequenceForm");//Series2模式時, sequenceForm！=null, 否則為null
            
            MainForm mainForm = null;//mainForm目前只用來 sound file path 及  mainForm.deviceList
            if (sequenceForm != null)
            {
                mainForm = sequenceForm.mainForm;
            }
            else
            {
                mainForm = (MainForm)Get_ParentObject("MainForm");
            }
            
            // A null sequence marks a standalone run; peak lists are refreshed and the run is
            // written to its file only in that case.
            Sequence sequence = (Sequence)(sampleRun.Get_ParentObject("Sequence"));
            bool configIsChanged = CheckToUpdateConfiguredDevices();
            // A standalone run ends here when any device setting had to be reset, restoring the
            // stop event and releasing the file first; in sequence mode the run goes on with the
            // reset settings.
            if ( configIsChanged && sequenceForm==null)
            {
                MessageBox.Show("樣品測試內所指定的部份或全部的偵檢器來源不存在, 已被變更");
                sampleRun.image = null;
                isNotAskedToStop.Set();
                startToRun = null;
                sampleRun.CheckToReleaseFromFile();
                return;
            }
            sampleRun.CheckToLoadedFormFile();
            
            tobeExclusivelyUsed.WaitOne();

            //關掉原先設的定時器
            for (kk = 0; kk < this.Count; kk++)
            {
                // Expects one peak user control per detector, at the same index.
                DetectorPeak_UserControl detectorPeak_UserControl = (DetectorPeak_UserControl)sampleRun.sampleRunForm.peakList_UC.detectorPeak_UserControlList[kk];
                detectorPeak_UserControl.BeginInvoke(detectorPeak_UserControl.update_peakList_Delegate,
                    new object[] { DetectorPeak_UserControl.enum_Update_peakList_Purposes.Retrieve_PeakList, false, -1 });//停止目前之Identification定時器
                DetectorData detectorData = this[kk];
                detectorData.detectorPointList.Clear();
                detectorData.peakList.Clear();
                ((DetectorPeak_UserControl)sampleRun.sampleRunForm.peakList_UC.detectorPeak_UserControlList[kk]).BeginInvoke(
                    ((DetectorPeak_UserControl)(sampleRun.sampleRunForm.peakList_UC.detectorPeak_UserControlList[kk])).update_peakList_Delegate,
                    new object[] { DetectorPeak_UserControl.enum_Update_peakList_Purposes.Retrieve_PeakList, false, -1 });
            }
            tobeExclusivelyUsed.ReleaseMutex();
            // The DI thread starts only after the lists are cleared and the waiting state is
            // shown.
            startToRun_DI = new System.Threading.Thread(new System.Threading.ThreadStart(this.StartToRun_DI));
            startToRun_DI.Priority = ThreadPriority.Highest;
            
            //開啟DI thread 等 "開始"按鈕被按下

            sampleRun.isInWaitingState = true;
            if (sequenceForm != null)
            {
                sequenceForm.BeginInvoke(
                sequenceForm.gridControl_Sequence_InvalidateRow_Delegate, new object[] { sampleRun });

            }
            
            startToRun_DI.Start();
            useDynamicRangesWhenCollectingData.Set();
            // Set again in case an earlier stop left it reset, so both loops start running.
            isNotAskedToStop.Set();



            SampleRunForm sampleRunForm = sampleRun.sampleRunForm;
            sampleRunForm.detectorCurve_UC.detectorCurve_DPB.Refresh();//定瞬間PAINT
            
            DateTime dateTimeNew = System.DateTime.Now;
            DateTime PCTime = System.DateTime.Now;
            // Created here but started only when the start signal arrives, so time spent waiting
            // does not count toward RunTime.
            runTimeTimer = new System.Timers.Timer(sampleRun.RunTime *1000*60);
            runTimeTimer.Elapsed += new System.Timers.ElapsedEventHandler(runTimeTimer_Elapsed);
            runTimeTimer.AutoReset = false;
            sampleRunForm.BeginInvoke(sampleRunForm.status_barStaticItemCaptionChange_Delegate , new object[] { "等待啟動訊號" });
            
            
            Device device = mainForm.deviceList[this[0].pCInterfacePos];
            int detectorPointListStartIdx = 0;
            // Each pass either handles a fresh start signal or takes one sample from every
            // detector; samples taken while waiting are discarded, because the trigger branch
            // clears each point list.
            while (this.isNotAskedToStop.WaitOne(0, true))//以DI判斷,實際開始去人探測(detectorPointList.Count!=0)
            {
                if (this.isTriggered)
                {
                    MainForm.PlaySound(mainForm.systemDirectory + "\\Images\\Musica Open.wav", System.IntPtr.Zero, MainForm.PlaySoundFlags.SND_ASYNC | MainForm.PlaySoundFlags.SND_NOWAIT | MainForm.PlaySoundFlags.SND_FILENAME);
                    // Cleared at once so the start steps run a single time per signal.
                    this.isTriggered = false;
                    tobeExclusivelyUsed.WaitOne();
                    sampleRun.runDateTime = System.DateTime.Now;
                    for (kk = 0; kk < this.Count; kk++)
                    {
                        DetectorData detectorData = this[kk];
                        detectorData.detectorPointList.Clear();
                        // Later point times are measured in minutes from PCTime, so they start
                        // near 0 at the trigger, and the redraw range restarts at index 0.
                        detectorPointListStartIdx = 0;
                        dateTimeRun = System.DateTime.Now;
                        dateTimeNew = dateTimeRun;
                        PCTime = dateTimeRun;
                        
                    }
                    tobeExclusivelyUsed.ReleaseMutex();
                    
                    sampleRunForm.detectorCurve_UC.detectorCurve_DPB.BeginInvoke(
                        sampleRunForm.detectorCurve_UC.detectorCurve_DPB.update_DPB_Delegate ,
                        new object[] { -1, -1 });
                    
                    //非強制停止的情況下, 定時自動結束.................
                    runTimeTimer.Start();
                    
                    sampleRunForm.BeginInvoke(sampleRunForm.status_barStaticItemCaptionChange_Delegate , new object[] { "正在接收偵檢器訊號" });
                    sampleRunForm.detectorCurve_UC.detectorCurve_DPB.haveToReArrangeLayOut.Set();
                    InitialDisplayedRanges();
                    sampleRunForm.detectorCurve_UC.detectorCurve_DPB.Refresh();
                    sampleRun.isInWaitingState = false;
                    if (sequenceForm != null)
                    {
                        sequenceForm.BeginInvoke(
                        sequenceForm.gridControl_Sequence_InvalidateRow_Delegate, new object[] { sampleRun });
                    }
                    
                }
                else
                {
                    float Ch1_V = 0, Ch2_V = 0;
                    tobeExclusivelyUsed.WaitOne();
                    for (ii = 0; ii < this.Count; ii++)
                    {
                        DetectorData detectorData = this[ii];
                        Device eitherAvailableDevice_Here = mainForm.deviceList[detectorData.pCInterfacePos];
                        
                        #region Get AD
                        // Only MP9401 devices are read here; detectors on other device types
                        // receive no points.
                        if (eitherAvailableDevice_Here.deviceType == Device.enum_DeviceType.MP9401)
                        {
                            MP9401 mP9401 = (MP9401)(Device)eitherAvailableDevice_Here;     
                            // One call returns both analog channels; deviceChannel 0 takes the
                            // first, 1 the second, and any other channel adds no point. The time
                            // is minutes since PCTime, e.g. 90 seconds after the trigger gives
                            // 1.5.
                            if (mP9401.GetAD(ref Ch1_V, ref Ch2_V))//24ms
                            {
                                TimeSpan timeSpan = System.DateTime.Now - PCTime;
                                if (detectorData.deviceChannel == 0)
                                {
                                    detectorData.detectorPointList.Add(new DetectorPoint(detectorData.detectorPointList, (float)(timeSpan.TotalMinutes), Ch1_V));
                                }
                                else if (detectorData.deviceChannel == 1)
                                {
                                    detectorData.detectorPointList.Add(new DetectorPoint(detectorData.detectorPointList, (float)(timeSpan.TotalMinutes), Ch2_V));
                                }
                            }
                           
                        }
                        #endregion
                    }
                    tobeExclusivelyUsed.ReleaseMutex();

                    

                    //定時每2秒重畫曲線
                    TimeSpan redrawTimeSpan = System.DateTime.Now - dateTimeNew;
                    // Every 2 seconds the first detector's points from detectorPointListStartIdx
                    // to its last index are queued for drawing; the next range starts at that last
                    // index, so consecutive ranges share one point.
                    if (redrawTimeSpan.TotalSeconds > 2)
                    {
                        sampleRunForm.detectorCurve_UC.detectorCurve_DPB.BeginInvoke(
                        sampleRunForm.detectorCurve_UC.detectorCurve_DPB.update_DPB_Delegate, 
                        new object[] { detectorPointListStartIdx, this[0].detectorPointList.Count-1 });
                        detectorPointListStartIdx = this[0].detectorPointList.Count-1;
                        dateTimeNew = System.DateTime.Now;
                    }


                }
            }
            // Run length in minutes from the start signal to the stop.
            sampleRun.timeRun = (float)((System.DateTime.Now - dateTimeRun).TotalMinutes);
            // Disposing also stops a timer that has not fired yet, as when the run was stopped by
            // hand.
            runTimeTimer.Dispose();

            if (sampleRun.isInWaitingState)
            {
                sampleRun.isInWaitingState = false;
            }
            if (sequenceForm != null)
            {
                sequenceForm.BeginInvoke(
                    sequenceForm.gridControl_Sequence_InvalidateRow_Delegate, new object[] { sampleRun });

            }
            // Held across peak identification, saving and the running-state updates below.
            tobeExclusivelyUsed.WaitOne();
            
            #region 啟動偵檢峰辨識並比對核種
            
            for (kk = 0; kk < this.Count; kk++)
            {
                DetectorPeak_UserControl detectorPeak_UserControl = (DetectorPeak_UserControl)sampleRunForm.peakList_UC.detectorPeak_UserControlList[kk];
                detectorPeak_UserControl.BeginInvoke(detectorPeak_UserControl.update_peakList_Delegate,
                    new object[] { DetectorPeak_UserControl.enum_Update_peakList_Purposes.Retrieve_PeakList, false, -1 });//停止目前之Identification定時器
                DetectorData detectorData = this[kk];
                detectorData.peakList.Clear();
                // For each detector the three identification steps run in this order, after its
                // peak list is cleared.
                detectorData.Initial_DO_PeakIdentification();
                detectorData.DO_PeakIdentification();
                detectorData.Finallize_DO_PeakIdentification();
                if (sequence == null)
                {
                    detectorPeak_UserControl.BeginInvoke(detectorPeak_UserControl.update_peakList_Delegate,
                        new object[] { DetectorPeak_UserControl.enum_Update_peakList_Purposes.Retrieve_PeakList, false, -1 });
                }
            }
            #endregion

            #region 儲存結果在file內並open sampleRunForm
            if (sequence == null)
            {
                // FileMode.Create replaces any earlier file of the same name; FileShare.Read lets
                // others read it while it is written.
                Stream stream = new FileStream(sampleRun.fileName, FileMode.Create, FileAccess.Write, FileShare.Read);
                System.Runtime.Serialization.Formatters.Binary.BinaryFormatter bf = new BinaryFormatter();
                sampleRun.Serialize(stream, bf);
                stream.Close();
            }
            else
            {
                sampleRun.Serialize(null, null);
            }
            //序列不做自動存檔
            #endregion


            
            if (sample != null)
            {
                // Signals the sample's event so a waiting next run can proceed; its state is
                // tested again below.
                sample.allowNextSampleRunToRun.Set();
                if (sample.startToRun == null)//比方切換去別一個頁面,觀察另一個樣品圖型後要離開,對sampleRunForm.sequenceForm而言樣品測試巳結束,但對sample而言巳5個樣品測試不是全完成了
                {
                    sampleRun.sampleRunForm.sequenceForm.deviceIsRunning =false ;
                }
            }
            else
            {
                sampleRun.sampleRunForm.sequenceForm.deviceIsRunning = false;
            }
            tobeExclusivelyUsed.ReleaseMutex();

            // Left signalled so the next run's polling loops do not stop at once.
            isNotAskedToStop.Set();
            startToRun = null;
            sampleRun.image = null;

            sampleRun.CheckToReleaseFromFile();

            sampleRunForm.BeginInvoke(sampleRunForm.status_barStaticItemCaptionChange_Delegate , new object[] { "準備" });
            
            // WaitOne(0, true) only tests the event, which is normally still signalled from above,
            // so in sequence mode the sequence form is asked through its delegate to handle this
            // run's form.
            if (sample != null && sequenceForm != null && sample.allowNextSampleRunToRun.WaitOne(0, true))//若使用者已按過或沒有被按, 自動顯示, 按過表只關測量結果
            {
                sequenceForm.BeginInvoke(sequenceForm.openOrCloseSampleRunForm_Delegate, new object[] { sampleRun, false });
            }


            MainForm.PlaySound(mainForm.systemDirectory + "\\Images\\Utopia Windows Exit.wav", System.IntPtr.Zero, MainForm.PlaySoundFlags.SND_ASYNC | MainForm.PlaySoundFlags.SND_NOWAIT | MainForm.PlaySoundFlags.SND_FILENAME);
        
        }//public void StartToRun()
        /// <summary>
        /// Resetting the event makes both polling loops leave on their next test; calling it when
        /// already stopped changes nothing.
        /// </summary>
        public void StopToRun()
        {
            if (isNotAskedToStop.WaitOne(0, true)) { isNotAskedToStop.Reset(); }
        }//public void StopToRun()
        #endregion Start and Stop
    }//public class DetectorDataList : CC_CollectionBase, DevExpress.Data.IXtraListNotify
}//namespace Practice
