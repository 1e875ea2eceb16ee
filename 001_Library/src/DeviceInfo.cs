/*
 * Looks up Windows devices through the SetupAPI and reads the Windows volume serial number through
 * kernel32. EnumerateDevices turns a device class name into a class GUID, opens the set of present
 * devices in that class, and reads the device at one index. It copies that device's friendly name,
 * or failing that its description, into the caller's buffer. CheckStorageExist and
 * CheckSubDisplayExist repeat the same open, enumerate, read and free steps for a hard-coded class
 * GUID, one index at a time, until a fixed name matches or the list runs out. GetVolumeSerial
 * stands apart and shares no state with them.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

namespace Library{
namespace Device{
internal class DeviceInfo
{
    private const Int32 DIGCF_PRESENT = 0x00000002;
    /// <summary>
    /// Serves both as the StringBuilder capacity and as the buffer size handed to the property
    /// reads, so the native call never writes past what was reserved.
    /// </summary>
    private const Int32 MAX_DEV_LEN = 1000;
    /// <summary>
    /// The friendly name is asked for first and the device description second, because not every
    /// device has a friendly name.
    /// </summary>
    private const Int32 SPDRP_FRIENDLYNAME = 0x0000000C;
    private const Int32 SPDRP_DEVICEDESC = 0x00000000;
 
    /// <summary>
    /// A first call with a size of 0 only reports in ReqSize how many GUIDs match, so the caller
    /// can size an array and call again.
    /// </summary>
    [DllImport("setupapi.dll")]
    private static extern bool SetupDiClassGuidsFromNameA(
        string ClassN,
        ref Guid guids,
        UInt32 ClassNameSize,
        ref UInt32 ReqSize
    );
 
    [DllImport("setupapi.dll")]
    private static extern IntPtr SetupDiGetClassDevsA(
        ref Guid ClassGuid,
        UInt32 Enumerator,
        IntPtr hwndParent,
        UInt32 Flags
    );
 
    /// <summary>
    /// SP_DEVINFO_DATA is a class, so it is marshalled as a pointer, which is the form the native
    /// function takes.
    /// </summary>
    [DllImport("setupapi.dll")]
    private static extern bool SetupDiEnumDeviceInfo(
        IntPtr DeviceInfoSet,
        UInt32 MemberIndex,
        SP_DEVINFO_DATA DeviceInfoData
    );
 
    [DllImport("setupapi.dll")]
    private static extern bool SetupDiDestroyDeviceInfoList(
        IntPtr DeviceInfoSet
    );
 
    [DllImport("setupapi.dll")]
    private static extern bool SetupDiGetDeviceRegistryPropertyA(
        IntPtr DeviceInfoSet,
        SP_DEVINFO_DATA DeviceInfoData,
        UInt32 Property,
        UInt32 PropertyRegDataType,
        StringBuilder PropertyBuffer,
        UInt32 PropertyBufferSize,
        IntPtr RequiredSize
    );

    [DllImport("kernel32.dll")]
    private static extern long GetVolumeInformation(string PathName,StringBuilder VolumeNameBuffer,UInt32 VolumeNameSize,ref UInt32 VolumeSerialNumber,ref UInt32 MaximumComponentLength,ref UInt32 FileSystemFlags,StringBuilder FileSystemNameBuffer,UInt32 FileSystemNameSize);

    //SetupDiGetClassDevs 函数返回的列表结构:SP_DEVINFO_DATA 结构
    [StructLayout(LayoutKind.Sequential)]    
    private class SP_DEVINFO_DATA
    {
        /// <summary>
        /// Must equal the native structure size, which is 28 bytes on a 32-bit process and 32 on a
        /// 64-bit one, because the last native field is pointer-sized.
        /// </summary>
        public int cbSize;
        public Guid ClassGuid;
        public int DevInst;
        public ulong Reserved;
    }

    /// <summary>
    /// Returns 0 on success, -1 when no device exists at DeviceIndex, -2 when the class name
    /// matches no GUID, -3 when the device set can't be opened and -4 when neither name property
    /// can be read; callers can count DeviceIndex up from 0 until -1.
    /// </summary>
    public static Int32 EnumerateDevices(UInt32 DeviceIndex, string ClassName, StringBuilder DeviceName)
    {
        UInt32 ReqSize = 0;
        Guid[] Guids= new Guid[] { Guid.Empty };
        IntPtr hDevInfo;
        SP_DEVINFO_DATA da = new SP_DEVINFO_DATA();
        bool bResult;
        //查找Class下所有的设备。
        bResult=SetupDiClassGuidsFromNameA(ClassName, ref Guids[0], ReqSize, ref ReqSize);
        // ReqSize still being 0 after the probe call means no class of that name is registered.
        if (ReqSize == 0)
        {
            DeviceName = new StringBuilder("");
            return -2;
        }
        if (bResult==false)
        {
            // The probe fails when more GUIDs exist than fit, so the array is resized to ReqSize
            // and the call is repeated. Only Guids[0] is used after that.
            Guids=new Guid[ReqSize];
            bResult = SetupDiClassGuidsFromNameA(ClassName, ref Guids[0], ReqSize, ref ReqSize); 
            if (bResult==false || ReqSize == 0)
                {
                 DeviceName = new StringBuilder("");
                 return -2;
                 }
        }
        //用SetupDiGetClassDevs函数返回当前系统的指定设备类型的设备信息集合的句柄。
        hDevInfo = SetupDiGetClassDevsA(
            ref Guids[0],//要返回的设备信息集合中的设备的类GUID。
            0, //可选的枚举器，不使用。
            IntPtr.Zero, //父窗口句柄，不使用。
            DIGCF_PRESENT //过滤方式，只返回当前存在的设备。
        );
        // A handle of -1 is INVALID_HANDLE_VALUE, meaning the device set was not created and must
        // not be destroyed.
        if (hDevInfo.ToInt64() == -1)
        {
            DeviceName = new StringBuilder("");
            return -3;
        }
         //处理每一个设备
        da.cbSize=IntPtr.Size == 8 ? 32 : 28; //结构体 SP_DEVINFO_DATA 的大小 
        da.DevInst = 0;//用于打开该class设备的DEVINST句柄。
        da.ClassGuid = Guid.Empty;//设备所属的类的 GUID。SetupDiEnumDeviceInfo会自动设置该成员。
        da.Reserved =0;//保留。必须为0；

        // This call fails once DeviceIndex passes the last present device. The list is freed
        // before returning.
        bResult = SetupDiEnumDeviceInfo(hDevInfo, DeviceIndex, da);
        if (bResult == false)
        {
            SetupDiDestroyDeviceInfoList(hDevInfo);
            DeviceName = new StringBuilder("");
            return -1;
        }
        DeviceName.Capacity = MAX_DEV_LEN;
        if (!SetupDiGetDeviceRegistryPropertyA(hDevInfo, da, SPDRP_FRIENDLYNAME, 0, DeviceName, MAX_DEV_LEN, IntPtr.Zero))
            {
                // This runs only when the friendly-name read failed, and it overwrites the same
                // buffer.
                bResult = SetupDiGetDeviceRegistryPropertyA(hDevInfo, da, SPDRP_DEVICEDESC, 0, DeviceName, MAX_DEV_LEN, IntPtr.Zero);
                if (bResult == false)
                {
                    SetupDiDestroyDeviceInfoList(hDevInfo);
                    DeviceName = new StringBuilder("");
                    return -4;
                }
            }
        // Every path after a successful open frees the device list exactly once.
        SetupDiDestroyDeviceInfoList(hDevInfo);
        return 0;
    }

    /// <summary>
    /// Opens the class set again for each index and compares each device name with a fixed string.
    /// It returns true on the first match. It returns false when the set can't be opened or the
    /// index passes the last device.
    /// </summary>
    public static bool CheckStorageExist()
    {
        uint DeviceIndex = 0;

        while (true)
        {
            Guid pGuids = new Guid(0x4d36e967, 0xe325, 0x11ce, 0xbf, 0xc1, 0x08, 0x00, 0x2b, 0xe1, 0x03, 0x18);
            IntPtr hDevInfo;
            SP_DEVINFO_DATA da = new SP_DEVINFO_DATA();

            StringBuilder DeviceName = new StringBuilder("");

            hDevInfo = SetupDiGetClassDevsA(ref pGuids, 0, IntPtr.Zero, DIGCF_PRESENT);
            if (hDevInfo.ToInt64() == -1)
            {
                DeviceName = new StringBuilder("");
                return false;
            }
            
            da.cbSize = IntPtr.Size == 8 ? 32 : 28; //结构体 SP_DEVINFO_DATA 的大小 
            da.DevInst = 0;//用于打开该class设备的DEVINST句柄。
            da.ClassGuid = Guid.Empty;//设备所属的类的 GUID。SetupDiEnumDeviceInfo会自动设置该成员。
            da.Reserved = 0;//保留。必须为0；

            bool bResult = SetupDiEnumDeviceInfo(hDevInfo, DeviceIndex, da);
            
            if (bResult == false)
            {
                SetupDiDestroyDeviceInfoList(hDevInfo);
                DeviceName = new StringBuilder("");
                return false;
            }
            DeviceName.Capacity = MAX_DEV_LEN;

            if (!SetupDiGetDeviceRegistryPropertyA(hDevInfo, da, SPDRP_FRIENDLYNAME, 0, DeviceName, MAX_DEV_LEN, IntPtr.Zero))
            {
                bResult = SetupDiGetDeviceRegistryPropertyA(hDevInfo, da, SPDRP_DEVICEDESC, 0, DeviceName, MAX_DEV_LEN, IntPtr.Zero);
                if (bResult == false)
                {
                    SetupDiDestroyDeviceInfoList(hDevInfo);
                    DeviceName = new StringBuilder("");
                    // A device with no readable name is skipped rather than ending the search, so
                    // the loop moves on to the next index.
                    DeviceIndex = DeviceIndex + 1;
                    continue;
                }
            }
            SetupDiDestroyDeviceInfoList(hDevInfo);

            // The comparison is exact and case-sensitive, so it must match the name character for
            // character, including the doubled space.
            if (DeviceName.ToString().Equals("BRIVERIA  Photo Frame USB Device"))
            {
                return true;
            }

            DeviceIndex = DeviceIndex + 1;
        }
    }

    /// <summary>
    /// Uses the same index walk as CheckStorageExist, but with a different class GUID and a
    /// different target name.
    /// </summary>
    public static bool CheckSubDisplayExist()
    {
        uint DeviceIndex = 0;

        while (true)
        {
            Guid pGuids = new Guid(0xff646f80, 0x8def, 0x11d2, 0x94, 0x49, 0x00, 0x10, 0x5a, 0x07, 0x5f, 0x6b);
            IntPtr hDevInfo;
            SP_DEVINFO_DATA da = new SP_DEVINFO_DATA();

            StringBuilder DeviceName = new StringBuilder("");

            hDevInfo = SetupDiGetClassDevsA(ref pGuids, 0, IntPtr.Zero, DIGCF_PRESENT);
            if (hDevInfo.ToInt64() == -1)
            {
                DeviceName = new StringBuilder("");
                return false;
            }
            
            da.cbSize = IntPtr.Size == 8 ? 32 : 28; //结构体 SP_DEVINFO_DATA 的大小 
            da.DevInst = 0;//用于打开该class设备的DEVINST句柄。
            da.ClassGuid = Guid.Empty;//设备所属的类的 GUID。SetupDiEnumDeviceInfo会自动设置该成员。
            da.Reserved = 0;//保留。必须为0；

            bool bResult = SetupDiEnumDeviceInfo(hDevInfo, DeviceIndex, da);
            
            if (bResult == false)
            {
                SetupDiDestroyDeviceInfoList(hDevInfo);
                DeviceName = new StringBuilder("");
                return false;
            }
            DeviceName.Capacity = MAX_DEV_LEN;

            if (!SetupDiGetDeviceRegistryPropertyA(hDevInfo, da, SPDRP_FRIENDLYNAME, 0, DeviceName, MAX_DEV_LEN, IntPtr.Zero))
            {
                bResult = SetupDiGetDeviceRegistryPropertyA(hDevInfo, da, SPDRP_DEVICEDESC, 0, DeviceName, MAX_DEV_LEN, IntPtr.Zero);
                if (bResult == false)
                {
                    SetupDiDestroyDeviceInfoList(hDevInfo);
                    DeviceName = new StringBuilder("");
                    DeviceIndex = DeviceIndex + 1;
                    continue;
                }
            }
            SetupDiDestroyDeviceInfoList(hDevInfo);

            // The comparison is exact and case-sensitive, so a device only matches if its friendly
            // name or description is exactly this string.
            if (DeviceName.ToString().Equals("BULK USB"))
            {
                return true;
            }

            DeviceIndex = DeviceIndex + 1;
        }
    }

    //
    //  Returns the volume serial number of the given drive letter or root directory.
    //

    public static string GetVolumeSerial(string strDriveLetter)
    {
        UInt32 nSerial = 0;
        UInt32 MaximumComponentLength = 0;
        System.Text.StringBuilder VolumeNameBuffer = new System.Text.StringBuilder(256);
        UInt32 FileSystemFlags = 0;
        System.Text.StringBuilder FileSystemNameBuffer = new System.Text.StringBuilder(256);
        // The return value is not checked. If the call fails, nSerial keeps its initial 0 and the
        // method returns "0".
        GetVolumeInformation(strDriveLetter, VolumeNameBuffer, (uint)VolumeNameBuffer.Capacity, ref nSerial, ref MaximumComponentLength, ref FileSystemFlags, FileSystemNameBuffer, (uint)FileSystemNameBuffer.Capacity);

        // Formats the unsigned serial in decimal, so a serial of 0x12345678 comes back as
        // "305419896".
        return Convert.ToString(nSerial);
    }
}
}
}
