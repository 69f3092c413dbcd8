using System;
using System.Collections.Generic;
using System.Management;
using System.Runtime.InteropServices;
using Xunit;

namespace HyperVCommonUtilities.Tests
{
    // VMSummaryInformation against the stand-in hosts (stubs/wmi/hosts.xml): this machine is a
    // Hyper-V host (root\virtualization\v2) with WEB01 (running, one snapshot) and SQL01 (off);
    // HVHOST02 is a 6.1 host (root\virtualization) with LEGACY01.
    public class VMSummaryInformationTests
    {
        static ManagementScope LocalV2()
        {
            return new ManagementScope(@"\\" + Environment.MachineName + @"\root\virtualization\v2");
        }

        static ManagementScope Hvhost02()
        {
            ManagementScope scope = new ManagementScope(@"\\HVHOST02\root\virtualization");
            scope.Options.Username = @"LAB\Administrator";
            scope.Options.Password = "Passw0rd!";
            return scope;
        }

        [Fact]
        public void SummaryOfARunningMachine()
        {
            string upTime, creationTime, heartbeat, memoryUsage, memoryAvailable, guestOS, notes;
            int buffer;
            ushort processors, load;
            VMSummaryInformation.GetSummaryInformation(new[] { "WEB01" }, LocalV2(), out upTime, out creationTime, out heartbeat, out memoryUsage,
                                                       out memoryAvailable, out guestOS, out buffer, out processors, out load, out notes);

            Assert.Equal("1d:1h:1m:1s:1ms", upTime);
            Assert.Equal("20230314101500.000000+000", creationTime);
            Assert.Equal("OK", heartbeat);
            Assert.Equal("3072", memoryUsage);
            Assert.Equal("25", memoryAvailable);
            Assert.Equal("Windows Server 2016 Standard", guestOS);
            Assert.Equal(20, buffer);
            Assert.Equal(2, processors);
            Assert.Equal(12, load);
            Assert.Equal("Intranet web server", notes);
        }

        [Fact]
        public void SummaryOfSeveralMachinesKeepsTheLastOneAndAStoppedMachineHasNoLiveValues()
        {
            string upTime, creationTime, heartbeat, memoryUsage, memoryAvailable, guestOS, notes;
            int buffer;
            ushort processors, load;
            VMSummaryInformation.GetSummaryInformation(new[] { "WEB01", "SQL01" }, LocalV2(), out upTime, out creationTime, out heartbeat, out memoryUsage,
                                                       out memoryAvailable, out guestOS, out buffer, out processors, out load, out notes);

            Assert.Equal("20230602140000.000000+000", creationTime);
            Assert.Equal(4, processors);
            Assert.Equal("Intranet web server", notes);     // SQL01 has no notes, so WEB01's stay
            Assert.Equal("1d:1h:1m:1s:1ms", upTime);        // and no uptime either
        }

        [Fact]
        public void SummaryOfAnUnknownMachineLeavesTheDefaults()
        {
            string upTime, creationTime, heartbeat, memoryUsage, memoryAvailable, guestOS, notes;
            int buffer;
            ushort processors, load;
            VMSummaryInformation.GetSummaryInformation(new[] { "NOSUCHVM" }, LocalV2(), out upTime, out creationTime, out heartbeat, out memoryUsage,
                                                       out memoryAvailable, out guestOS, out buffer, out processors, out load, out notes);

            Assert.Equal(string.Empty, creationTime);
            Assert.Equal(0, processors);
        }

        [Fact]
        public void MemoryAndProcessorSettings()
        {
            ulong max, min, startup;
            bool dynamic;
            uint buffer, weight;
            string units;
            VMSummaryInformation.GetMemoryInformation(new[] { "WEB01" }, LocalV2(), out max, out min, out startup, out dynamic, out buffer, out weight, out units);
            Assert.Equal(new object[] { 8192UL, 1024UL, 4096UL, true, 20U, 5000U, "byte * 2^20" }, new object[] { max, min, startup, dynamic, buffer, weight, units });

            ulong limit, reservation;
            uint cpuWeight;
            ushort sockets;
            bool compatibility;
            VMSummaryInformation.GetProcessorInformation("SQL01", LocalV2(), out limit, out reservation, out cpuWeight, out sockets, out compatibility);
            Assert.Equal(new object[] { 99UL, 0UL, 200U, (ushort)2, true }, new object[] { limit, reservation, cpuWeight, sockets, compatibility });
        }

        [Fact]
        public void ManagementActions()
        {
            string startup, shutdown, snapshotRoot, smartPaging, systemType;
            TimeSpan delay;
            VMSummaryInformation.GetManagementActions("WEB01", LocalV2(), out startup, out delay, out shutdown, out snapshotRoot, out smartPaging, out systemType);

            Assert.Equal("Restart if previously active", startup);
            Assert.Equal(TimeSpan.FromSeconds(90), delay);
            Assert.Equal("Save state", shutdown);
            Assert.Equal(@"C:\Hyper-V\WEB01\Snapshots", snapshotRoot);
            Assert.Equal("A realized virtual machine.", systemType);
        }

        [Fact]
        public void HardDisksOfAMachine()
        {
            List<string> paths;
            VMSummaryInformation.GetvirtualHardDiskPath("SQL01", LocalV2(), out paths);
            Assert.Equal(new[] { @"D:\VMs\SQL01\SQL01.avhdx" }, paths);

            string name, format, type, location, parent;
            long size, fileSize;
            VMSummaryInformation.GetVirtualHardDiskSettings("SQL01", LocalV2(), paths[0], out name, out format, out type, out location, out size, out parent, out fileSize);
            Assert.Equal(new object[] { "SQL01.avhdx", "Vhdx", "Differencing", @"D:\VMs\Base\WS2016-base.vhdx", 136365211648L, 4294967296L },
                         new object[] { name, format, type, parent, size, fileSize });
        }

        [Fact]
        public void SettingsOfAMissingDiskFileFail()
        {
            string name, format, type, location, parent;
            long size, fileSize;
            Assert.Throws<ManagementException>(() => VMSummaryInformation.GetVirtualHardDiskSettings("SQL01", LocalV2(), @"D:\VMs\gone.vhdx", out name, out format,
                                                                                                     out type, out location, out size, out parent, out fileSize));
        }

        [Fact]
        public void DisksOfAnUnknownMachineOrHostFail()
        {
            List<string> paths;
            Exception unknownVm = Assert.Throws<Exception>(() => VMSummaryInformation.GetvirtualHardDiskPath("NOSUCHVM", LocalV2(), out paths));
            Assert.Equal("VM NOSUCHVM is not valid", unknownVm.Message);

            COMException unreachable = Assert.Throws<COMException>(() =>
                VMSummaryInformation.GetvirtualHardDiskPath("WEB01", new ManagementScope(@"\\NOSUCHHOST\root\virtualization\v2"), out paths));
            Assert.Equal(unchecked((int)0x800706BA), unreachable.ErrorCode);
        }

        [Fact]
        public void NetworkOfAMachine()
        {
            string adapter, switchName, connection, status;
            VMSummaryInformation.GetAdapterInformation("SQL01", LocalV2(), out adapter);
            Assert.Equal("Network Adapter: [Dynamic MAC:00155D010A02]", adapter);

            VMSummaryInformation.GetVirtualSwitch("WEB01", LocalV2(), out switchName, out connection, out status);
            Assert.Equal(new[] { "External LAN", "External", "OK" }, new[] { switchName, connection, status });
            VMSummaryInformation.GetVirtualSwitch("SQL01", LocalV2(), out switchName, out connection, out status);
            Assert.Equal(new[] { "Internal", "Internal" }, new[] { switchName, connection });

            string macSpoofing, dhcpGuard, routerGuard, mirroring, teaming;
            VMSummaryInformation.GetAdapterFeatureSettings("WEB01", LocalV2(), out macSpoofing, out dhcpGuard, out routerGuard, out mirroring, out teaming);
            Assert.Equal(new[] { "Disabled", "Enabled", "Disabled", "Source", "Disabled" }, new[] { macSpoofing, dhcpGuard, routerGuard, mirroring, teaming });
        }

        [Fact]
        public void MountedMedia()
        {
            string media, controller, location;
            VMSummaryInformation.GetMountedMedia("WEB01", LocalV2(), out media, out controller, out location);
            Assert.Equal(new[] { @"C:\ISO\tools.iso", "IDE Controller 1", "Drive: 0" }, new[] { media, controller, location });
        }

        [Fact]
        public void SnapshotsOfAMachine()
        {
            ManagementBaseObject[] snapshots;
            VMSummaryInformation.GetSnapshotsInformation("WEB01", LocalV2(), out snapshots);
            string name = (string)Assert.Single(snapshots)["ElementName"];
            Assert.Equal("WEB01 - Before update", name);

            ulong max, min, startup;
            bool dynamic;
            uint buffer, weight;
            string units;
            VMSummaryInformation.GetSnapshotMemoryInformation(name, LocalV2(), out max, out min, out startup, out dynamic, out buffer, out weight, out units);
            Assert.Equal(2048UL, startup);

            string shutdown, timeSync, exchange, heartbeat, backup;
            VMSummaryInformation.GetSnapShotIntegration(name, LocalV2(), out shutdown, out timeSync, out exchange, out heartbeat, out backup);
            Assert.Equal(new[] { "Enabled", "Disabled", "Enabled", "Enabled", "Enabled" }, new[] { shutdown, timeSync, exchange, heartbeat, backup });

            VMSummaryInformation.GetSnapshotsInformation("SQL01", LocalV2(), out snapshots);
            Assert.Empty(snapshots);
        }

        [Fact]
        public void ReplicationRelationship()
        {
            string health, state, time, lastReplication, lastApply, type;
            VMSummaryInformation.GetReplicationRelationshipInfo("WEB01", 0, LocalV2(), out health, out state, out time, out lastReplication, out lastApply, out type);
            Assert.Equal(new[] { "Normal", "Replicating", "Regular" }, new[] { health, state, type });

            Assert.Throws<ManagementException>(() =>
                VMSummaryInformation.GetReplicationRelationshipInfo("WEB01", 1, LocalV2(), out health, out state, out time, out lastReplication, out lastApply, out type));
            Assert.Throws<ArgumentException>(() =>
                VMSummaryInformation.GetReplicationRelationshipInfo("WEB01", 2, LocalV2(), out health, out state, out time, out lastReplication, out lastApply, out type));
        }

        [Fact]
        public void MachineOfAVersion61Host()
        {
            string startup, shutdown, snapshotRoot, smartPaging, systemType;
            TimeSpan delay;
            VMSummaryInformation.GetManagementActionsForV("LEGACY01", Hvhost02(), out startup, out delay, out shutdown, out snapshotRoot, out smartPaging, out systemType);
            Assert.Equal(new object[] { "Restart if previously active", TimeSpan.FromSeconds(45), "Save state" }, new object[] { startup, delay, shutdown });

            List<string> paths;
            VMSummaryInformation.GetVirtualHardDiskPathforV("LEGACY01", Hvhost02(), out paths);
            string name, format, type, location, size, parent, fileSize;
            VMSummaryInformation.GetVirtualHardDiskInfoForV("LEGACY01", Hvhost02(), Assert.Single(paths), out name, out format, out type, out location, out size, out parent, out fileSize);
            Assert.Equal(new[] { "LEGACY01.vhd", "DynamicallyExpanding", "42949672960", "9663676416" }, new[] { name, type, size, fileSize });

            string switchName, status;
            VMSummaryInformation.GetVirtualSwitchForV("LEGACY01", Hvhost02(), out switchName, out status);
            Assert.Equal("Legacy LAN", switchName);
        }

        [Fact]
        public void Version61ReadersFindNothingOnAVersion2Host()
        {
            string startup, shutdown, snapshotRoot, smartPaging, systemType;
            TimeSpan delay;
            VMSummaryInformation.GetManagementActionsForV("WEB01", LocalV2(), out startup, out delay, out shutdown, out snapshotRoot, out smartPaging, out systemType);
            Assert.Equal(new object[] { string.Empty, TimeSpan.Zero }, new object[] { startup, delay });
        }
    }
}
