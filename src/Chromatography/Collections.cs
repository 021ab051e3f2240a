/*
 * Keeps the program's object lists, builds them back from the sequence and run files, and drives
 * one sample's runs. Each list keeps a parent and passes a "modified" flag up to it through
 * reflection, and looks up its ancestors by class name. Lists write their version, then their
 * count, then their items, and must read them back in the same order. ProgramTypesBinder limits
 * which types a formatter may create while reading those files. Sample.StartToRun opens each run's
 * window through the sequence form and starts the run's acquisition thread, and Sample.StopToRun
 * can stop it from another thread.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;

namespace Practice
{
    /// <summary>
    /// Base of the program's lists: keeps its parent, passes "modified" up the parent chain as
    /// MBRObj does, and writes its own part (a version number) into the sequence files.
    /// </summary>
    [Serializable]
    public class CC_CollectionBase : CollectionBase
    {
        public object parent;
        /// <summary>
        /// Written first by every list; DeSerialize replaces this default of 10 with the number
        /// read from the stream.
        /// </summary>
        public int version = 10;
        /// <summary>
        /// Starts true, so a list counts as modified until something sets it false, as
        /// SampleList.DeSerialize does.
        /// </summary>
        private bool memberModified = true;

        public CC_CollectionBase(object parent)
        {
            this.parent = parent;
        }

        public bool MemberModified
        {
            get
            {
                return memberModified;
            }
            set
            {
                // Only true is passed up the parent chain; setting false clears this list's own
                // flag and leaves its parent's flag as it is.
                memberModified = value;
                if (value)
                {
                    SetOnParent("MemberModified", true);
                }
            }
        }

        /// <summary>
        /// Has no setter state of its own; the value only goes to the parent's property of the same
        /// name.
        /// </summary>
        public bool MemberModified_InIndependentFiles
        {
            set
            {
                SetOnParent("MemberModified_InIndependentFiles", value);
            }
        }

        /// <summary>
        /// Looks the property up by name on the parent's runtime type, so any parent with a
        /// writable property of that name is updated. A null parent, or one without such a
        /// property, makes the call do nothing.
        /// </summary>
        private void SetOnParent(string property, bool value)
        {
            if (parent == null)
            {
                return;
            }
            PropertyInfo propertyInfo = parent.GetType().GetProperty(property);
            if (propertyInfo != null && propertyInfo.CanWrite)
            {
                propertyInfo.SetValue(parent, value, null);
            }
        }

        /// <summary>
        /// Walks up the chain by simple type name. If the parent's class has this name, the parent
        /// is returned; otherwise the parent's own public Get_ParentObject is called through
        /// reflection with the same name. For example, DetectorData asking for "SampleRun" climbs
        /// until a SampleRun is found. The result is null when the chain ends or a parent has no
        /// such method.
        /// </summary>
        public object Get_ParentObject(string className)
        {
            if (parent == null)
            {
                return null;
            }
            Type type = parent.GetType();
            if (type.Name == className)
            {
                return parent;
            }
            MethodInfo method = type.GetMethod("Get_ParentObject");
            if (method == null)
            {
                return null;
            }
            return method.Invoke(parent, new object[] { className });
        }

        /// <summary>
        /// The base part of the format is the version alone; subclasses write their count and items
        /// after it.
        /// </summary>
        public virtual void Serialize(Stream stream, IFormatter formatter)
        {
            formatter.Serialize(stream, version);
        }

        /// <summary>
        /// Subclasses hide this with new rather than override it, so the version that runs depends
        /// on the static type of the reference the call goes through.
        /// </summary>
        public bool DeSerialize(Stream stream, IFormatter formatter)
        {
            version = (int)formatter.Deserialize(stream);
            return true;
        }
    }

    /// <summary>The modification log of an object: its entries are kept in the object's file.</summary>
    [Serializable]
    public class ModiLogList : CC_CollectionBase
    {
        public ModiLogList(object parent)
            : base(parent)
        {
        }

        /// <summary>
        /// Format: version, count, then each entry as a string. An entry of any other type fails
        /// the cast.
        /// </summary>
        public override void Serialize(Stream stream, IFormatter formatter)
        {
            base.Serialize(stream, formatter);
            formatter.Serialize(stream, Count);
            for (int i = 0; i < Count; i++)
            {
                formatter.Serialize(stream, (string)List[i]);
            }
        }

        public new bool DeSerialize(Stream stream, IFormatter formatter)
        {
            base.DeSerialize(stream, formatter);
            // Clearing before the loop makes the read replace the entries rather than add to them.
            // The count read first is used only as a countdown.
            List.Clear();
            for (int i = (int)formatter.Deserialize(stream); i > 0; i--)
            {
                List.Add((string)formatter.Deserialize(stream));
            }
            return true;
        }
    }

    /// <summary>
    /// Lets the sequence and run files name only the program's own types and the system's plain
    /// values (numbers, strings, dates and arrays of numbers).
    /// </summary>
    public class ProgramTypesBinder : SerializationBinder
    {
        /// <summary>
        /// The simple assembly name decides where the type is looked up: in this program's
        /// assembly, or else in the core library, so version differences in the name are ignored.
        /// From the core library only primitives, string, DateTime and arrays of primitives pass.
        /// For example, System.Single is allowed, while System.Collections.Hashtable is refused
        /// with a SerializationException. A name that is not found also throws.
        /// </summary>
        public override Type BindToType(string assemblyName, string typeName)
        {
            Assembly own = typeof(ProgramTypesBinder).Assembly;
            Type type = (new AssemblyName(assemblyName).Name == own.GetName().Name ? own : typeof(object).Assembly).GetType(typeName);
            if (type == null || type.Assembly != own && !(type.IsPrimitive || type == typeof(string) || type == typeof(DateTime)
                || type.IsArray && type.GetElementType().IsPrimitive))
            {
                throw new SerializationException("not a type of this program: " + typeName);
            }
            return type;
        }
    }

    /// <summary>A list of sequences; the program makes none, Sequence only names it.</summary>
    [Serializable]
    public class SequenceList : CC_CollectionBase
    {
        /// <summary>
        /// Raised only when OnRecordChanged is called; adding or removing items here does not raise
        /// it.
        /// </summary>
        public event System.ComponentModel.ListChangedEventHandler ListChanged;

        public SequenceList(object parent)
            : base(parent)
        {
        }

        public void OnRecordChanged(System.ComponentModel.ListChangedEventArgs e)
        {
            if (ListChanged != null)
            {
                ListChanged(this, e);
            }
        }

        public int IndexOf(object value)
        {
            return List.IndexOf(value);
        }
    }

    /// <summary>One sample of a sequence: its name, run time and sample runs.</summary>
    [Serializable]
    public class Sample : MBRObj
    {
        public SampleRunList sampleRunList = null;
        public Sequence sequence = null;
        public Thread startToRun = null;
        /// <summary>
        /// Starts signalled. StartToRun resets it before each run's acquisition and waits for it to
        /// be set again, which only happens from other code before the last step.
        /// </summary>
        public ManualResetEvent allowNextSampleRunToRun = new ManualResetEvent(true);
        private float runTime = 30;
        /// <summary>
        /// Volatile because StopToRun writes it from another thread while StartToRun polls it.
        /// </summary>
        private volatile bool askedToStop = false;
        /// <summary>
        /// The run whose acquisition is in progress, read by StopToRun so it can stop that run's
        /// detectors.
        /// </summary>
        private SampleRun runningSampleRun = null;

        public Sample(object parentSampleList)
            : base(parentSampleList)
        {
            sampleRunList = new SampleRunList(this);
        }

        public string Name
        {
            get
            {
                return name;
            }
            set
            {
                name = value;
                MemberModified = true;
            }
        }

        /// <summary>The sample's run time in minutes, which each of its runs takes over.</summary>
        public float RunTime
        {
            get
            {
                return runTime;
            }
            set
            {
                // Each run is loaded with CheckToLoadedFormFile before its runTime is written,
                // then released with CheckToReleaseFromFile, so the change is marked modified in
                // each run.
                runTime = value;
                for (int i = 0; i < sampleRunList.Count; i++)
                {
                    SampleRun sampleRun = sampleRunList[i];
                    sampleRun.CheckToLoadedFormFile();
                    sampleRun.runTime = value;
                    sampleRun.MemberModified = true;
                    sampleRun.CheckToReleaseFromFile();
                }
                MemberModified = true;
            }
        }

        public int IndexInList
        {
            get
            {
                // Casts the parent to SampleList, so it throws if the sample's parent is of
                // another type. It returns -1 when the sample is not in the list, which makes
                // IndexInList_1_Based 0.
                return ((SampleList)parent).IndexOf(this);
            }
        }

        public int IndexInList_1_Based
        {
            get
            {
                return IndexInList + 1;
            }
        }

        public override void Serialize(Stream stream, IFormatter formatter)
        {
            // A null stream is the save path from SampleList.Serialize(null, null). Nothing is
            // written for the sample itself; its runs are only asked to save their own files.
            if (stream == null)
            {
                sampleRunList.Serialize(null, null);
                return;
            }
            // Order: MBRObj part, run time as a float, then the runs. DeSerialize reads them in
            // the same order.
            base.Serialize(stream, formatter);
            formatter.Serialize(stream, runTime);
            sampleRunList.Serialize(stream, formatter);
        }

        public override bool DeSerialize(Stream stream, IFormatter formatter)
        {
            base.DeSerialize(stream, formatter);
            runTime = (float)formatter.Deserialize(stream);
            return sampleRunList.DeSerialize(stream, formatter);
        }

        /// <summary>
        /// Runs the sample's runs one after another: each run's window opens first, its
        /// acquisition runs on its own thread, and the next run starts once it has finished.
        /// </summary>
        public void StartToRun()
        {
            // Cleared at the start so an earlier stop request does not end this pass.
            askedToStop = false;
            SequenceForm sequenceForm = (SequenceForm)Get_ParentObject("SequenceForm");
            for (int i = 0; i < sampleRunList.Count && !askedToStop; i++)
            {
                SampleRun sampleRun = sampleRunList[i];
                // The window is opened on the form's UI thread through Invoke, with true as the
                // second argument.
                sequenceForm.Invoke(sequenceForm.openOrCloseSampleRunForm_Delegate, new object[] { sampleRun, true });
                // Waits in 100 ms steps rather than blocking, so a stop request can end the wait
                // for the run's window to load.
                while (sampleRun.loaded_sampleRunForm.WaitOne(100, false) == false)
                {
                    if (askedToStop)
                    {
                        break;
                    }
                }
                if (askedToStop)
                {
                    break;
                }
                // The gate is closed before the acquisition thread starts, so WaitOne below blocks
                // until other code opens it for this run.
                allowNextSampleRunToRun.Reset();
                runningSampleRun = sampleRun;
                sampleRun.detectorDataList.startToRun = new Thread(new ThreadStart(sampleRun.detectorDataList.StartToRun));
                sampleRun.detectorDataList.startToRun.Start();
                allowNextSampleRunToRun.WaitOne();
                // Then polls every 50 ms until the run's detectorDataList.startToRun field is
                // cleared, before moving to the next run.
                while (sampleRun.detectorDataList.startToRun != null)
                {
                    Thread.Sleep(50);
                }
            }
            runningSampleRun = null;
            // Opening the gate and clearing startToRun after the loop releases any waiter, whether
            // all runs ended or a stop broke the loop. The sequence is then signalled so it can go
            // on to its next sample.
            allowNextSampleRunToRun.Set();
            startToRun = null;
            if (sequence != null)
            {
                sequence.allowNextSampleToRun.Set();
            }
        }

        public void StopToRun()
        {
            askedToStop = true;
            // Read once into a local, so a concurrent write of null between the check and the call
            // cannot cause a failure.
            SampleRun sampleRun = runningSampleRun;
            if (sampleRun != null)
            {
                sampleRun.detectorDataList.StopToRun();
            }
        }
    }

    /// <summary>The samples of a sequence.</summary>
    [Serializable]
    public class SampleList : CC_CollectionBase
    {
        public SampleList(object parent)
            : base(parent)
        {
        }

        public Sample this[int index]
        {
            get
            {
                return (Sample)List[index];
            }
            set
            {
                List[index] = value;
            }
        }

        public int Add(Sample sample)
        {
            // Add marks the list modified before adding; Insert, Remove and Clear mark it after
            // the change.
            MemberModified = true;
            return List.Add(sample);
        }

        public void Insert(int index, Sample sample)
        {
            List.Insert(index, sample);
            MemberModified = true;
        }

        public void Remove(Sample sample)
        {
            List.Remove(sample);
            MemberModified = true;
        }

        public new void Clear()
        {
            List.Clear();
            MemberModified = true;
        }

        public int IndexOf(object value)
        {
            return List.IndexOf(value);
        }

        /// <summary>With a stream, writes the samples into it; without one, each sample saves its runs' files.</summary>
        public override void Serialize(Stream stream, IFormatter formatter)
        {
            // With no stream, the header is skipped and each sample only has its runs save their
            // files.
            if (stream != null)
            {
                base.Serialize(stream, formatter);
                formatter.Serialize(stream, Count);
            }
            for (int i = 0; i < Count; i++)
            {
                this[i].Serialize(stream, formatter);
            }
        }

        public new bool DeSerialize(Stream stream, IFormatter formatter)
        {
            base.DeSerialize(stream, formatter);
            int count = (int)formatter.Deserialize(stream);
            List.Clear();
            for (int i = 0; i < count; i++)
            {
                // Each sample is created with this list as parent and added before it reads
                // itself, so its parent lookups and IndexInList already work while it is being
                // read.
                Sample sample = new Sample(this);
                List.Add(sample);
                sample.DeSerialize(stream, formatter);
            }
            // Clears only this list's flag, because false is not passed up to the parent.
            MemberModified = false;
            return true;
        }
    }

    /// <summary>A detector the sequence or a run uses: card type, interface position, channel.</summary>
    [Serializable]
    public class Used_Device
    {
        public object parent;
        /// <summary>
        /// These properties only store their values and do not mark anything modified.
        /// </summary>
        public Device.enum_DeviceType expectedDeviceType;
        public MP9401.enum_SubType subType;
        public int pCInterfacePos = 0;
        public int channelIndexIn_Device = 0;
        public bool auto_DoPeakIdentification = true;

        public Used_Device(Used_DeviceList parent, Device.enum_DeviceType deviceType, MP9401.enum_SubType subType)
        {
            this.parent = parent;
            expectedDeviceType = deviceType;
            this.subType = subType;
        }

        public int PCInterfacePos
        {
            get
            {
                return pCInterfacePos;
            }
            set
            {
                pCInterfacePos = value;
            }
        }

        public int ChannelIndexIn_Device
        {
            get
            {
                return channelIndexIn_Device;
            }
            set
            {
                channelIndexIn_Device = value;
            }
        }

        public bool Auto_DoPeakIdentification
        {
            get
            {
                return auto_DoPeakIdentification;
            }
            set
            {
                auto_DoPeakIdentification = value;
            }
        }

        /// <summary>
        /// Five values in a fixed order: device type, subtype, interface position, channel,
        /// peak-identification flag. DeSerialize reads them back in the same order.
        /// </summary>
        public void Serialize(Stream stream, IFormatter formatter)
        {
            formatter.Serialize(stream, expectedDeviceType);
            formatter.Serialize(stream, subType);
            formatter.Serialize(stream, pCInterfacePos);
            formatter.Serialize(stream, channelIndexIn_Device);
            formatter.Serialize(stream, auto_DoPeakIdentification);
        }

        public void DeSerialize(Stream stream, IFormatter formatter)
        {
            expectedDeviceType = (Device.enum_DeviceType)formatter.Deserialize(stream);
            subType = (MP9401.enum_SubType)formatter.Deserialize(stream);
            pCInterfacePos = (int)formatter.Deserialize(stream);
            channelIndexIn_Device = (int)formatter.Deserialize(stream);
            auto_DoPeakIdentification = (bool)formatter.Deserialize(stream);
        }
    }

    [Serializable]
    public class Used_DeviceList : CC_CollectionBase
    {
        public Used_DeviceList(object parent)
            : base(parent)
        {
        }

        public Used_Device this[int index]
        {
            get
            {
                return (Used_Device)List[index];
            }
            set
            {
                List[index] = value;
            }
        }

        public int Add(Used_Device device)
        {
            MemberModified = true;
            return List.Add(device);
        }

        public override void Serialize(Stream stream, IFormatter formatter)
        {
            base.Serialize(stream, formatter);
            formatter.Serialize(stream, Count);
            for (int i = 0; i < Count; i++)
            {
                this[i].Serialize(stream, formatter);
            }
        }

        public new bool DeSerialize(Stream stream, IFormatter formatter)
        {
            base.DeSerialize(stream, formatter);
            List.Clear();
            for (int i = (int)formatter.Deserialize(stream); i > 0; i--)
            {
                // The type and subtype given here are overwritten at once by the values read from
                // the stream. Unlike SampleList, the device is added only after it has been read.
                Used_Device device = new Used_Device(this, Device.enum_DeviceType.MP9401, MP9401.enum_SubType.ch2_24bit);
                device.DeSerialize(stream, formatter);
                List.Add(device);
            }
            return true;
        }

        /// <summary>
        /// Makes new devices with the same five values, parented to this list, so later changes to
        /// either list do not affect the other. Because the list is cleared first, copying a list
        /// onto itself leaves it empty.
        /// </summary>
        public void CopyFrom(Used_DeviceList other)
        {
            List.Clear();
            for (int i = 0; i < other.Count; i++)
            {
                Used_Device otherDevice = other[i];
                Used_Device device = new Used_Device(this, otherDevice.expectedDeviceType, otherDevice.subType);
                device.pCInterfacePos = otherDevice.pCInterfacePos;
                device.channelIndexIn_Device = otherDevice.channelIndexIn_Device;
                device.auto_DoPeakIdentification = otherDevice.auto_DoPeakIdentification;
                List.Add(device);
            }
            MemberModified = true;
        }
    }
}

// Namespaces that using lines of the first commit's files name; nothing is used from them.
namespace SampleList
{
}
namespace DataObject
{
}
namespace OrtecMCB
{
}
