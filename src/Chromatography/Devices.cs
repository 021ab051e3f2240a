using System.Collections;
using MP9401Card;

namespace Practice
{
    /// <summary>A data acquisition device on an interface position of the PC.</summary>
    public class Device
    {
        public enum enum_DeviceType { MP9401 }

        public int hDevice = -1;
        public enum_DeviceType deviceType;
        public int availableChannels = 0;
        private string name = "";

        public string Name
        {
            get
            {
                return name;
            }
            set
            {
                name = value;
            }
        }

        /// <summary>The digital input of the channel: 0 is the start signal.</summary>
        public virtual int GetDI(int channel)
        {
            return 1;
        }
    }

    /// <summary>The MP9401 A/D card: two 24-bit input channels and a start-signal input.</summary>
    public class MP9401 : Device
    {
        public enum enum_SubType { ch2_24bit }

        public DeviceList ownerList;
        public Used_Device used_Device;

        public MP9401(DeviceList ownerList, Used_Device used_Device)
        {
            this.ownerList = ownerList;
            this.used_Device = used_Device;
            deviceType = enum_DeviceType.MP9401;
            availableChannels = 2;
            hDevice = CardDriver.Open(used_Device.pCInterfacePos);
        }

        public static bool ExistanceAndAvailable(int pos)
        {
            return CardDriver.Present(pos);
        }

        public void DisConnect()
        {
            if (hDevice != -1)
            {
                CardDriver.Close(hDevice);
            }
            hDevice = -1;
        }

        /// <summary>Reads both channels' voltages; false when the card cannot be read.</summary>
        public bool GetAD(ref float ch1V, ref float ch2V)
        {
            if (hDevice == -1)
            {
                return false;
            }
            float ch1, ch2;
            if (CardDriver.ReadAD(hDevice, out ch1, out ch2) == false)
            {
                return false;
            }
            ch1V = ch1;
            ch2V = ch2;
            return true;
        }

        public override int GetDI(int channel)
        {
            if (hDevice == -1)
            {
                return 1;
            }
            return CardDriver.ReadDI(hDevice, channel);
        }
    }

    /// <summary>The devices found on this PC, in interface-position order.</summary>
    public class DeviceList : CollectionBase
    {
        public MainForm mainForm;

        public DeviceList(MainForm mainForm)
        {
            this.mainForm = mainForm;
        }

        public Device this[int index]
        {
            get
            {
                return (Device)List[index];
            }
        }

        public int Add(Device device)
        {
            return List.Add(device);
        }

        /// <summary>True when at least one device was found and every one opened.</summary>
        public bool IsAllDeviceValid()
        {
            if (Count == 0)
            {
                return false;
            }
            for (int i = 0; i < Count; i++)
            {
                if (this[i].hDevice == -1)
                {
                    return false;
                }
            }
            return true;
        }
    }
}
