/*
 * Defines a sequence: an ordered list of samples that share one detector configuration and one
 * save folder, which it can save, load and run. StartToRun runs on its own thread and starts each
 * sample's StartToRun on a further thread, one at a time. Two manual-reset events carry the
 * control between them: allowNextSampleToRun gates when the next sample may start, and
 * isNotAskedToStop is cleared by StopToRun to end the loop. Saving writes the sequence's own
 * fields, then the detector list, then the samples, and DeSerialize reads them back in that same
 * order.
 */
using System;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading;

namespace Practice
{
    [Serializable]
    public class Sequence : MBRObj
    {
        SequenceList ownerList = null;
        internal SequenceList OwnerList
        {
            set { ownerList = value; }
            get { return ownerList; }
        }
        /// <summary>
        /// Throws if the sequence has not been placed in a list, because ownerList is then null.
        /// </summary>
        public int IndexInList { get { return ownerList.IndexOf(this); } }

        public SampleList sampleList = null;
        public SequenceForm sequenceForm = null;
        public Used_DeviceList usedDetectorList = null;
        public string folderToSaveTo = "";
        /// <summary>
        /// Setting the name marks the sequence as modified, so the next Serialize rewrites the
        /// structure file; setting the folder does not.
        /// </summary>
        public string Name { set { name = value; MemberModified = true; } get { return name; } }
        public string FolderToSaveTo
        {
            set
            {
                if (FolderToSaveTo == value)
                {
                    return;
                }
                folderToSaveTo = value;
            }
            get { return folderToSaveTo; }
        }

        /// <summary>
        /// Starts signaled so the first sample can start at once; it is reset each time a sample is
        /// launched.
        /// </summary>
        public ManualResetEvent allowNextSampleToRun = new ManualResetEvent(true);
        /// <summary>
        /// Signaled while running may continue; StopToRun resets it and the run loop exits on its
        /// next poll.
        /// </summary>
        public ManualResetEvent isNotAskedToStop = new ManualResetEvent(true);
        public Thread startToRun = null;
        public Sample runningSample = null;
        public void OnRecordChanged()
        {
            // A sequence not yet in a list has no one to notify, so nothing is raised.
            if (OwnerList != null)
            {
                OwnerList.OnRecordChanged(
                new System.ComponentModel.ListChangedEventArgs(
                    System.ComponentModel.ListChangedType.ItemChanged,
                    OwnerList.IndexOf(this)));
            }
        }

        /// <summary>
        /// The parent must be a SequenceForm, or the cast throws. Each new sequence starts with one
        /// detector: MP9401 of subtype ch2_24bit at interface position 0, channel 0, with automatic
        /// peak identification.
        /// </summary>
        public Sequence(object parent)
            : base(parent)
        {
            sampleList = new SampleList(this);

            sequenceForm = (SequenceForm)parent;
            usedDetectorList = new Used_DeviceList(this);

            SequenceForm seqForm = (SequenceForm)Get_ParentObject("SequenceForm");
            MainForm mainForm = seqForm.mainForm;

            Used_Device geigerDetector = null;
            geigerDetector = new Used_Device(usedDetectorList, Device.enum_DeviceType.MP9401,
                MP9401.enum_SubType.ch2_24bit);
            geigerDetector.PCInterfacePos = 0;
            geigerDetector.ChannelIndexIn_Device = 0;         
            geigerDetector.Auto_DoPeakIdentification = true;
            usedDetectorList.Add(geigerDetector);
        }
        /// <summary>
        /// When modified, the structure file is recreated in full; the write order must match
        /// DeSerialize. When unmodified, only the samples are asked to save, with no stream.
        /// </summary>
        public void Serialize()
        {
            if (MemberModified)
            {
                // save self, usedDetectorList, and sampleList
                string filename = folderToSaveTo + "\\sequence_structure.bin";
                using (Stream str = new FileStream(filename, FileMode.Create, FileAccess.Write, FileShare.Read))
                {
                    BinaryFormatter binfor = new BinaryFormatter();
                    base.Serialize(str, binfor);
                    usedDetectorList.Serialize(str, binfor);
                    MemberModified = true;
                    sampleList.Serialize(str, binfor);
                }
            }
            else
            {
                // save all others
                sampleList.Serialize(null, null);
            }
            MemberModified = false;
        }
        /// <summary>
        /// Any exception from any of the three reads gives false, and MemberModified is then left
        /// as it was; it is cleared only on a full read.
        /// </summary>
        public override bool DeSerialize(Stream stream, IFormatter formatter)
        {
            try
            {
                base.DeSerialize(stream, formatter);
                usedDetectorList.DeSerialize(stream, formatter);
                sampleList.DeSerialize(stream, formatter);
                MemberModified = false;
            }
            catch
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Flattens every run of every sample, in sample order, into one new list; a sequence with
        /// no samples yields an empty list. The list's parent is set only after all runs are added.
        /// </summary>
        public SampleRunList getCollectedSampleRunList()
        {
            SampleRunList sampleRunList = new SampleRunList(null);
            for (int i = 0; i < sampleList.Count; i++)
            {
                Sample sample = sampleList[i];
                for (int j = 0; j < sample.sampleRunList.Count; j++)
                {
                    SampleRun sampleRun = sample.sampleRunList[j];
                    sampleRunList.Add(sampleRun);
                }
            }
            sampleRunList.parent = this;
            return sampleRunList;
        }
        /// <summary>
        /// Runs on the startToRun thread. If any run's detector list had to change, it shows a
        /// message, clears the running state and starts nothing.
        /// </summary>
        public void StartToRun()
        {
            bool needToRemove = CheckToUpdateConfiguredDevices();
            if (needToRemove == true)
            {
                System.Windows.Forms.MessageBox.Show("部份或全部樣品測試內所指定的部份或全部的偵檢器來源不存在, 已被變更");
                isNotAskedToStop.Set();
                startToRun = null;
                sequenceForm.deviceIsRunning = false;
                return;
            }

            int doingThisSample = 0;
            // Polls every 200 ms. Each started sample resets allowNextSampleToRun, so the next
            // sample waits until the event is signaled again.
            while (isNotAskedToStop.WaitOne(0, true))
            {
                // After the last sample has started, the loop ends only once the event is signaled
                // again, and it ends by resetting isNotAskedToStop.
                if (doingThisSample == sampleList.Count)
                {
                    if (allowNextSampleToRun.WaitOne(0, true))
                    {
                        isNotAskedToStop.Reset();
                        break;
                    }
                    Thread.Sleep(200);
                    continue;
                }
                if (allowNextSampleToRun.WaitOne(0, true))
                {
                    allowNextSampleToRun.Reset();
                    runningSample = sampleList[doingThisSample];
                    runningSample.sequence = this;
                    runningSample.startToRun = new Thread(new ThreadStart(runningSample.StartToRun));
                    runningSample.startToRun.Start();
                    doingThisSample++;
                    Thread.Sleep(200);
                }
                Thread.Sleep(200);
            }

            // On a stop request while a sample is still running, the sample is asked to stop, and
            // this thread waits, checking every 100 ms, until that sample clears its startToRun.
            if (runningSample != null && runningSample.startToRun != null)
            {
                runningSample.StopToRun();
                while (runningSample.startToRun != null)
                {
                    Thread.Sleep(100);
                }
            }
            // Both events are set back to signaled so the sequence can run again, and then the
            // sequence is saved.
            runningSample = null;
            allowNextSampleToRun.Set();
            isNotAskedToStop.Set();
            startToRun = null;
            Serialize();
            sequenceForm.deviceIsRunning = false;
        }
        /// <summary>
        /// Only sets a flag; the run thread notices it within about 200 ms and does the cleanup
        /// itself.
        /// </summary>
        public void StopToRun()
        {
            if (isNotAskedToStop.WaitOne(0, true))
            {
                isNotAskedToStop.Reset();
            }
        }
        /// <summary>
        /// Checks that a file can be created at the path. While a file exists, "_A" is appended: if
        /// "run.bin" exists it tries "run.bin_A". The probe file is created, closed and deleted, so
        /// an existing file is never overwritten.
        /// </summary>
        public static bool ValidFileName(string fileName)
        {
            string tryFileName = fileName;
            try
            {
                while (File.Exists(tryFileName))
                {
                    tryFileName = tryFileName + "_A";
                }
                Stream str = new FileStream(tryFileName, FileMode.Create, FileAccess.Write, FileShare.Read);
                str.Close();
            }
            catch (Exception)
            {
                // A failed create with a non-empty name still tries to delete the probe file, and
                // ignores any error from that.
                if (fileName != "")
                {
                    try
                    {
                        File.Delete(tryFileName);
                    }
                    catch
                    { }
                }
                return false;
            }
            File.Delete(tryFileName);
            return true;
        }
        /// <summary>
        /// Each run is released from its file before the lists are emptied.
        /// </summary>
        public void ClearAllLists()
        {
            for (int i = 0; i < sampleList.Count; i++)
            {
                Sample sample = sampleList[i];
                for (int j = 0; j < sample.sampleRunList.Count; j++)
                {
                    SampleRun sampleRun = sample.sampleRunList[j];
                    sampleRun.CheckToReleaseFromFile();
                }
                sample.sampleRunList.Clear();
            }
            sampleList.Clear();
        }
        /// <summary>
        /// For each run: load it, copy in the sequence's detector list, update its detector data,
        /// refresh its open form if there is one, then release it again.
        /// </summary>
        public void CheckToUpdateDetectorDataList_ForAll_SampleRuns()
        {
            for (int i = 0; i < sampleList.Count; i++)
            {
                Sample sample = sampleList[i];
                for (int j = 0; j < sample.sampleRunList.Count; j++)
                {
                    SampleRun sampleRun = sample.sampleRunList[j];
                    sampleRun.CheckToLoadedFormFile();
                    sampleRun.usedDetectorList.CopyFrom(this.usedDetectorList);
                    sampleRun.CheckToUpdateDetectorDataList();
                    if (sampleRun.sampleRunForm != null)
                    {
                        sampleRun.sampleRunForm.UpdateContents();
                    }
                    sampleRun.CheckToReleaseFromFile();
                }

            }
        }
        /// <summary>
        /// Does not stop at the first change, so every run's detector list is checked and updated;
        /// returns true if any one of them changed.
        /// </summary>
        public bool CheckToUpdateConfiguredDevices()
        {
            bool needToRemove = false;
            for (int i = 0; i < sampleList.Count; i++)
            {
                Sample sample = sampleList[i];
                for (int j = 0; j < sample.sampleRunList.Count; j++)
                {
                    SampleRun sampleRun = sample.sampleRunList[j];
                    if (sampleRun.detectorDataList.CheckToUpdateConfiguredDevices() == true)
                    {
                        needToRemove = true;
                    }
                }
            }
            return needToRemove;
        }
    }
}
