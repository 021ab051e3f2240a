/*
 * Keeps the ordered runs of a chromatography sample and saves and restores them through a
 * formatter. SampleRunList holds SampleRun items, gives each inserted run a back reference, and
 * raises ListChanged so bound views can refresh. Its Serialize writes a run count and then hands
 * the stream to each run in turn, and DeSerialize reads it back in the same order. Inside a
 * sequence, a run writes only its file name to the shared stream and keeps its body in its own
 * .sru file in the sequence folder. Detector data is loaded from that file on demand and dropped
 * again through a counted pair of calls, each made while holding the detector data list's mutex.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Xml.Serialization;
using System.Threading;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Printing;
using Microsoft.Win32;
using System.Diagnostics;
using System.ComponentModel;
using System.Windows.Forms;
using System.Security.AccessControl;
using System.Security.Principal;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Docking;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid.Columns;
using DevExpress.Utils;
using DevExpress.Data;
using DevExpress.Data.Filtering;
using SampleList;


namespace Practice
{
    /// <summary>
    /// Collection of SampleRun objects that tracks changes through MemberModified and reports adds,
    /// removals and item edits through ListChanged.
    /// </summary>
    [Serializable]
    public class SampleRunList : CC_CollectionBase, IXtraListNotify
    {

        public SampleRunList(object parent) : base(parent) 
        {


        }



        /// <summary>
        /// With a stream, writes the base data, then the run count, then each run. With a null
        /// stream, only the runs are asked to serialize, so no count or file name reaches a shared
        /// stream.
        /// </summary>
        public override void Serialize(Stream stream, IFormatter formatter)
        {
            if (stream != null)
            {
                base.Serialize(stream, formatter);

                // Place the number of sample runs.
                formatter.Serialize(stream, Count);

                // Make each sample run do its own serialization.
                for (int ii = 0; ii < Count; ++ii)
                {
                    this[ii].Serialize(stream, formatter);
                }
            }
            else
            {
                for (int ii = 0; ii < Count; ++ii)
                {
                    this[ii].Serialize(stream, formatter);
                }
            }
        }

        /// <summary>
        /// Must read in the exact order Serialize wrote: base data, count, then one run body per
        /// count.
        /// </summary>
        public bool DeSerialize(Stream stream, IFormatter formatter)
        {
            base.DeSerialize(stream, formatter);
            int count = (int)formatter.Deserialize(stream);
            // Existing runs are discarded and rebuilt, so a count of 0 leaves the list empty.
            this.Clear();
            for (int ii = 0; ii < count; ++ii)
            {
                // The run is added before its own DeSerialize so that it already has this list as
                // parent and a valid index when its .sru file name is rebuilt.
                this.Add(new SampleRun(this));

                // Then deserialize index.
                this[ii].DeSerialize(stream, formatter);
            }
            // Clear and Add have set MemberModified to true, so it is reset here; a freshly loaded
            // list counts as unchanged.
            MemberModified = false;
            return true;
        }

        /// <summary>
        /// Setting OwnerList lets the run later raise ItemChanged on this list through
        /// SampleRun.OnRecordChanged.
        /// </summary>
        protected override void OnInsertComplete(int index, object value)
        {
            base.OnInsertComplete(index, value);
            SampleRun sampleRun = value as SampleRun;
            if (sampleRun != null)
            {
                sampleRun.OwnerList = this;
            }
            OnRecordChanged(new ListChangedEventArgs(ListChangedType.ItemAdded, index));
            MemberModified = true;
        }

        protected override void OnRemoveComplete(int index, object value)
        {
            base.OnRemoveComplete(index, value);
            OnRecordChanged(new ListChangedEventArgs(ListChangedType.ItemDeleted, index));
            MemberModified = true;
        }

        /// <summary>
        /// Shared by list-level changes and by item changes forwarded from
        /// SampleRun.OnRecordChanged; with no subscribers it does nothing.
        /// </summary>
        protected internal void OnRecordChanged(ListChangedEventArgs e)
        {
            if (ListChanged != null)
            {
                ListChanged(this, e);
            }
        }

        public int Add(SampleRun sampleRun)
        {
            MemberModified = true;
            return List.Add(sampleRun);
        }

        public bool Contains(SampleRun sampleRun)
        {
            return List.Contains(sampleRun);
        }

        public void Remove(SampleRun sampleRun)
        {
            List.Remove(sampleRun);
            MemberModified = true;
        }

        public void Clear()
        {
            List.Clear();
            MemberModified = true;
        }

        public void Insert(int index, SampleRun sampleRun)
        {
            List.Insert(index, sampleRun);
            MemberModified = true;
        }

        public int IndexOf(object value)
        {
            return List.IndexOf(value);
        }

        /// <summary>
        /// The getter casts, so an element that is not a SampleRun throws InvalidCastException.
        /// </summary>
        public SampleRun this[int index]
        {
            get
            {
                return (SampleRun)List[index];
            }
            set
            {
                List[index] = value;
            }
        }

        /// <summary>
        /// Returns the run after the given one, or null when it is last or not in the list; with 3
        /// runs, the run at index 2 gives null.
        /// </summary>
        public SampleRun NextSampleRun(SampleRun sampleRun)
        {
            int i = IndexOf(sampleRun);
            if (i >= 0 && i + 1 < Count)
            {
                return this[i + 1];
            }
            return null;
        }

        // The collection implements IXtraListNotify.ListChanged.
        public event ListChangedEventHandler ListChanged;
    }

    /// <summary>
    /// One run of a sample: its detector setup, captured detector data, run time and plate-number
    /// standard, with the bulk data kept in a separate file while it is not in use.
    /// </summary>
    [Serializable]
    public class SampleRun : MBRObj
    {
        /// <summary>
        /// Selects the standard used for the theoretical plate number; new runs default to USP.
        /// </summary>
        public enum enum_TheoreticalPlateNumberStandard
        {
            USP,
            EUP,
            JP,
        }

        /// <summary>
        /// Reports this run as changed at its current index in the owning list; a run not yet
        /// inserted has no owner and raises nothing.
        /// </summary>
        public void OnRecordChanged()
        {
            if (
                ownerList != null
                )
            {
                ownerList.OnRecordChanged(new ListChangedEventArgs(ListChangedType.ItemChanged,
                   ownerList.IndexOf(this)));
            }
        }

        public ManualResetEvent loaded_sampleRunForm = new ManualResetEvent(false);
        public SampleRunForm sampleRunForm = null;
        private SampleRunList ownerList = null;
        public Used_DeviceList usedDetectorList = null;
        public DetectorDataList detectorDataList = null;
        public Sample curSample = null;
        public float timeRun = 0;
        /// <summary>
        /// Default run time, replaced in the constructor by the sample's run time when a parent
        /// sample exists.
        /// </summary>
        public float runTime = 30;
        public bool isInWaitingState = false;
        public DateTime runDateTime;
        public DateTime latestUserInterActiveDateTime;
        public string fileName = null;           // Set in deserialization. Used when no sequence.
        public string sampleName = null;

        public enum_TheoreticalPlateNumberStandard theoreticalPlateNumberStandard
             = enum_TheoreticalPlateNumberStandard.USP;
        /// <summary>
        /// Takes the run time from the parent Sample if there is one and sets up one default
        /// detector, an MP9401 ch2_24bit at interface position 0, channel 0, with automatic peak
        /// identification. The detector data list starts empty and is linked back to this run.
        /// </summary>
        public SampleRun(object parent)
            : base(parent)
        {
            runDateTime = DateTime.Now;
            latestUserInterActiveDateTime = DateTime.Now;
            curSample = (Sample)Get_ParentObject("Sample");
            if (curSample != null)
            {
                runTime = curSample.RunTime;
            }
            usedDetectorList = new Used_DeviceList(this);
            Used_Device anUsedDetector = null;
            // A parent SequenceForm is required here, since its mainForm is read at once.
            SequenceForm theSequenceForm = (SequenceForm)(this.Get_ParentObject("SequenceForm"));
            MainForm theMainForm = theSequenceForm.mainForm;
            anUsedDetector = new Used_Device(usedDetectorList, Device.enum_DeviceType.MP9401, MP9401.enum_SubType.ch2_24bit);
            anUsedDetector.PCInterfacePos = 0;
            anUsedDetector.ChannelIndexIn_Device = 0;
            anUsedDetector.Auto_DoPeakIdentification = true;
            usedDetectorList.Add(anUsedDetector);
            detectorDataList = new DetectorDataList(this);
            detectorDataList.sampleRun = this;
        }


        /// <summary>
        /// Runs under the detector data mutex so the data cannot change while it is written.
        /// </summary>
        public override void Serialize(Stream stream, IFormatter formatter)
        {
            // Place the information of Sample.
            detectorDataList.tobeExclusivelyUsed.WaitOne();
            Sequence theSequence = (Sequence)Get_ParentObject("Sequence");
            if(
                theSequence != null
                && stream!=null
                )
            {
                // The file name comes from the sample name and 1-based position: the second run of
                // sample "A" is stored as "A_R2.sru".
                fileName = SampleName + "_R" + IndexInList_1_Based.ToString() + ".sru";
                formatter.Serialize(stream, fileName);
            }
            // Unmodified runs are skipped, so inside a sequence their existing .sru file is left
            // as it is.
            if (MemberModified)
            {
                Stream newStream = null;
                if (theSequence != null)
                {
                    string fileAddress =
                        theSequence.FolderToSaveTo + @"\" + SampleName + "_R" + IndexInList_1_Based.ToString() + ".sru";
                    newStream = new FileStream(fileAddress, FileMode.Create, FileAccess.Write, FileShare.Read);
                    // The body goes to its own file with a new BinaryFormatter in place of the
                    // caller's formatter.
                    formatter = new BinaryFormatter();
                }
                else
                {
                    newStream = stream;
                }
                base.Serialize(newStream, formatter);
                usedDetectorList.Serialize(newStream, formatter);
                MemberModified = true;
                detectorDataList.Serialize(newStream, formatter);
                // These fields must stay in the same order as DeSerialize reads them.
                formatter.Serialize(newStream, theoreticalPlateNumberStandard);
                formatter.Serialize(newStream, runTime);
                if (theSequence != null)
                {
                    newStream.Close();
                }
                MemberModified = false;
            }
            detectorDataList.tobeExclusivelyUsed.ReleaseMutex();
        }

        /// <summary>
        /// Mirrors Serialize under the same mutex: inside a sequence it reads the file name from
        /// the shared stream and then the body from that file in the sequence folder; otherwise it
        /// reads the body directly from the given stream.
        /// </summary>
        public override bool DeSerialize(Stream stream, IFormatter formatter)
        {
            detectorDataList.tobeExclusivelyUsed.WaitOne();
            Sequence theSequence = (Sequence)Get_ParentObject("Sequence");
            if (theSequence != null)
            {
                fileName = (string)formatter.Deserialize(stream);
            }
            Stream newStream = null;
            if (theSequence != null)
            {
                string fileAddress = theSequence.FolderToSaveTo + @"\" + fileName;
                newStream = new FileStream(fileAddress, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);
            }
            else
            {
                newStream = stream;
            }
            base.DeSerialize(newStream, formatter);
            usedDetectorList.DeSerialize(newStream, formatter);
            detectorDataList.DeSerialize(newStream, formatter);
            // The plate-number standard and run time are read last, as Serialize wrote them.
            theoreticalPlateNumberStandard = (enum_TheoreticalPlateNumberStandard)(formatter.Deserialize(newStream));
            runTime = (float)formatter.Deserialize(newStream);
            if (theSequence != null)
            {
                newStream.Close();
            }
            // Loading counts as unchanged, so the next Serialize will not rewrite the file.
            MemberModified = false;
            detectorDataList.tobeExclusivelyUsed.ReleaseMutex();
            return true;
        }

        // Useonly to check whether the form is in file and 
        // Dynamically load the form in file.
        int count_CheckToLoadedFormFile = 0;
        /// <summary>
        /// Reference-counted load: only the first caller, when the count is 0, reads the body from
        /// disk, and each call must be matched by CheckToReleaseFromFile.
        /// </summary>
        public void CheckToLoadedFormFile()
        {
            detectorDataList.tobeExclusivelyUsed.WaitOne();
            if (count_CheckToLoadedFormFile == 0)
            {
                // A modified run keeps its in-memory data, so unsaved edits are not overwritten by
                // the older file.
                if (MemberModified == false)
                {
                    Sequence theSequence = (Sequence)Get_ParentObject("Sequence");
                    // The sequence's modified flag is captured and restored afterwards so that
                    // loading from disk does not leave the sequence marked as changed.
                    bool originalSequenceModified = theSequence != null && theSequence.MemberModified;
                    if (theSequence != null)
                    {
                        string fileAddress =
                            theSequence.FolderToSaveTo + @"\" + SampleName + "_R" + IndexInList_1_Based.ToString() + ".sru";
                        FileStream stream = new FileStream(fileAddress, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);
                        BinaryFormatter formatter = new BinaryFormatter { Binder = new ProgramTypesBinder() };
                        base.DeSerialize(stream, formatter);
                        usedDetectorList.DeSerialize(stream, formatter);
                        detectorDataList.DeSerialize(stream, formatter);
                        // The run time, which follows in the file, is not read here; the value
                        // already in memory is kept.
                        theoreticalPlateNumberStandard = (enum_TheoreticalPlateNumberStandard)formatter.Deserialize(stream);
                        stream.Close();
                        theSequence.MemberModified = originalSequenceModified;
                        MemberModified = false;
                    }
                    else
                    {
                        // Without a sequence the body is read from fileName, which DeSerialize
                        // set.
                        FileStream stream = new FileStream(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);
                        BinaryFormatter formatter = new BinaryFormatter { Binder = new ProgramTypesBinder() };
                        base.DeSerialize(stream, formatter);
                        usedDetectorList.DeSerialize(stream, formatter);
                        detectorDataList.DeSerialize(stream, formatter);
                        theoreticalPlateNumberStandard = (enum_TheoreticalPlateNumberStandard)formatter.Deserialize(stream);
                        stream.Close();
                        MemberModified = false;
                    }
                }
            }
            count_CheckToLoadedFormFile++;
            detectorDataList.tobeExclusivelyUsed.ReleaseMutex();
        }

        // Check if the form is to be released from file.
        public void CheckToReleaseFromFile()
        {
            detectorDataList.tobeExclusivelyUsed.WaitOne();
            if (count_CheckToLoadedFormFile == 1)
            {
                if (MemberModified == false)
                {
                    Sequence theSequence = (Sequence)Get_ParentObject("Sequence");
                    bool originalSequenceModified = theSequence != null && theSequence.MemberModified;
                    for (int ii = 0; ii < detectorDataList.Count; ii++)
                    {
                        DetectorData aDetectorData = detectorDataList[ii];
                        aDetectorData.detectorPointList.Clear();
                        aDetectorData.peakList.Clear();
                        aDetectorData.displayedCurveList.Clear();
                    }
                    // After clearing, the detector data list is empty until the next
                    // CheckToLoadedFormFile.
                    detectorDataList.Clear();
                    if (theSequence != null)
                    {
                        theSequence.MemberModified = originalSequenceModified;
                    }
                    MemberModified = false;
                }
            }
            count_CheckToLoadedFormFile--;
            detectorDataList.tobeExclusivelyUsed.ReleaseMutex();
        }




        /// <summary>
        /// Loads the data, makes detectorDataList match usedDetectorList in length and settings,
        /// refreshes the form, then releases. For example, with 1 used detector and 3 data entries,
        /// the last two entries are removed.
        /// </summary>
        public void CheckToUpdateDetectorDataList()
        {
            CheckToLoadedFormFile();
            while (detectorDataList.Count < usedDetectorList.Count)
            {
                detectorDataList.Add(new DetectorData(detectorDataList));
            }
            while (detectorDataList.Count > usedDetectorList.Count)
            {
                detectorDataList.RemoveAt(detectorDataList.Count - 1);
            }

            for (int ii = 0; ii < detectorDataList.Count; ii++)
            {
                // Entries are matched by index, so data entry ii takes the interface position and
                // channel of used detector ii.
                detectorDataList[ii].PCInterfacePos = usedDetectorList[ii].pCInterfacePos;
                detectorDataList[ii].DeviceChannel = usedDetectorList[ii].channelIndexIn_Device;
                detectorDataList[ii].Update_displayedCurveList();
            }
            if (sampleRunForm != null)
            {
                sampleRunForm.Update();
            }
            CheckToReleaseFromFile();
        }


        /// <summary>
        /// Set by SampleRunList.OnInsertComplete; used only to forward change notifications.
        /// </summary>
        internal SampleRunList OwnerList
        {
            get
            {
                return ownerList;
            }
            set
            {
                ownerList = value;
            }
        }


        /// <summary>
        /// Replacing the list notifies the owner list and marks the run modified.
        /// </summary>
        public DetectorDataList DetectorDataList
        {
            get
            {
                return detectorDataList;
            }
            set
            {
                detectorDataList = value;
                OnRecordChanged();
                MemberModified = true;
            }
        }


        /// <summary>
        /// Uses the parent passed to the constructor, which must be a SampleRunList; a run not
        /// found gives -1.
        /// </summary>
        public int IndexInList
        {
            get
            {
                return ((SampleRunList)parent).IndexOf(this);
            }
        }

        /// <summary>
        /// A run not found gives 0, which would then appear in .sru file names and in SampleRumINF.
        /// </summary>
        public int IndexInList_1_Based
        {
            get
            {
                return ((SampleRunList)parent).IndexOf(this) + 1;
            }
        }

        /// <summary>
        /// Reads and writes the parent sample's name, so curSample must not be null.
        /// </summary>
        public string SampleName
        {
            get
            {
                return curSample.Name;
            }
            set
            {
                curSample.Name = value;
            }
        }
        /// <summary>
        /// Writes the sample's run time, marks this run modified and refreshes the sequence grid so
        /// the new value shows.
        /// </summary>
        public float RunTime_Sample
        {
            get
            {
                return curSample.RunTime;
            }
            set
            {
                CheckToLoadedFormFile();
                curSample.RunTime = value;
                SequenceForm theSequenceForm = (SequenceForm)(curSample.Get_ParentObject("SequenceForm"));
                MemberModified = true;
                theSequenceForm.gridControl_Sequence.RefreshDataSource();
                MemberModified = true;
            }
        }

        /// <summary>
        /// The getter returns the local runTime; when a sample exists, the setter writes to the
        /// sample instead, so the local value keeps what the constructor or DeSerialize gave it.
        /// </summary>
        public float RunTime
        {
            get
            {
                return runTime;
            }
            set
            {
                if (curSample != null)
                {
                    curSample.RunTime = value;
                }
                else
                {
                    runTime = value;
                }
                MemberModified = true;
            }
        }

        /// <summary>
        /// Position text for the grid: the third of five runs gives "3/5"; without a sample it
        /// falls back to fileName.
        /// </summary>
        public string SampleRumINF
        {
            get
            {
                if (curSample == null)
                {
                    return fileName;
                }
                string theSampleRumINF = IndexInList_1_Based.ToString() + "/"
                    + curSample.sampleRunList.Count.ToString();
                return theSampleRumINF;
            }
        }

        public string SampleRum_Image
        {
            get
            {
                return "";
            }
        }


        /// <summary>
        /// Thumbnail cached after the first GetImage; later calls return it unchanged, whatever
        /// rectangle they pass.
        /// </summary>
        public Image image = null;
        /// <summary>
        /// Draws the first detector's chromatogram into a bitmap the size of providedRectangle,
        /// loading the data for the duration and releasing it afterwards.
        /// </summary>
        public Image GetImage(Rectangle providedRectangle)
        {
            Graphics g = null;
            if (image == null)
            {
                CheckToLoadedFormFile();
                // With no detector data, the image is just a black frame drawn with a 10-pixel
                // pen.
                if (detectorDataList.Count == 0)
                {
                    // Process empty chromatogram.
                    image = new Bitmap(providedRectangle.Width, providedRectangle.Height);
                    g = Graphics.FromImage(image);
                    using (Pen pen = new Pen(Color.Black, 10)) g.DrawRectangle(pen, 0, 0, providedRectangle.Width, providedRectangle.Height);
                    g.Dispose();
                    CheckToReleaseFromFile();
                    return image;
                }
                image = new Bitmap(providedRectangle.Width, providedRectangle.Height);
                g = Graphics.FromImage(image);
                Region originalRegion = g.Clip;
                // A copy of the clip is drawn with, so the original region and transform can be
                // put back after painting.
                g.Clip = new Region(originalRegion.GetRegionData());
                Matrix originalMatrix = g.Transform;
                DetectorData onlyDetectorData = detectorDataList[0];
                // The curves are copied for image use, so laying them out in the thumbnail
                // rectangle does not alter the curves used on screen.
                DisplayedCurveList tobeImageDisplayedCurveList = new DisplayedCurveList(null);
                tobeImageDisplayedCurveList.CopyFrom(onlyDetectorData.displayedCurveList, 
                    DisplayedCurveList.enum_Purposes_CopyFrom.ForImage);
                onlyDetectorData.InitialDisplayedRanges(tobeImageDisplayedCurveList);
                GraphicRelateds.ReArrangeLayOut_DisplayedCurveList(tobeImageDisplayedCurveList, null, null, providedRectangle, onlyDetectorData);
                tobeImageDisplayedCurveList.SetAll_haveToFillGraphPathOfPeaks();
                GraphicRelateds.PaintObjects_DisplayedCurveList(tobeImageDisplayedCurveList, null, g, providedRectangle, onlyDetectorData,
                    Screen.PrimaryScreen.Bounds, false);
                g.Clip = originalRegion;
                g.Transform = originalMatrix;
                g.Dispose();
                CheckToReleaseFromFile();
            }
            return image;
        }

        /// <summary>
        /// Setting the same value returns early, so only a real change marks the run modified.
        /// </summary>
        public bool Activated
        {
            get
            {
                return activated;
            }
            set
            {
                if (Activated == value)
                {
                    return;
                }
                activated = value;
                MemberModified = true;
            }
        }

    }
}
