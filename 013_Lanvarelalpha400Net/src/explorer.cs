/*
 * Keeps one shared registry that maps HID devices to service object classes and tells listeners
 * when matching hardware comes or goes. Refresh builds the physical device list and loads service
 * object descriptions in a temporary AppDomain. GetDevices and GetDevicesByHardwareIds match
 * devices against each service object's hardware id ranges, and SafeDeviceCollection resolves
 * paths claimed by several service objects. Created EcrDevice instances and registered EcrExplorer
 * listeners are held only weakly, each under its own lock, and pruned when found dead;
 * plug-and-play callbacks reach both through RaiseEvent.
 */
using System;
using System.Globalization;
using System.Collections.Generic;
using System.Threading;
using System.Security.Policy;
using System.Reflection;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using Lanvarel.HidLibrary;

namespace Lanvarel.alpha400Net
{
    internal sealed class Explorer
    {
        /// <summary>
        /// Static for the process: each EcrDevice made by CreateInstance(DeviceInfo) is tracked
        /// here without being kept alive, so RaiseEvent can route events to it and
        /// SafeDeviceCollection.GetDevices can reuse its device info.
        /// </summary>
        private readonly static List<WeakReference> _CreatedServiceObjects =
            new List<WeakReference>();

        /// <summary>
        /// Replaced whole by Refresh through Interlocked.Exchange; readers take the reference once
        /// and enumerate that copy.
        /// </summary>
        ServiceObjectCollection ServiceObjects = new ServiceObjectCollection();
        private object ecrExplorerSyncRoot = new object();
        /// <summary>
        /// Listeners added by SetEventHandlers, guarded by ecrExplorerSyncRoot; collected entries
        /// are pruned by RaiseEvent and by the pool callback.
        /// </summary>
        private List<WeakReference> ecrExplorers = new List<WeakReference>();
        /// <summary>
        /// Built when the class is first used, so the first access pays for the constructor's full
        /// device and assembly scan.
        /// </summary>
        private static volatile Explorer s_explorer = new Explorer();

        private PhysicalDeviceInfo physicalDeviceInfo;

        private static object loadedServiceObjectsSyncRoot = new object();

        private AutoResetEvent ecrExplorersEvent = new AutoResetEvent(false);

        public Explorer()
        {
            Logger.Info("Explorer", "Entering Explorer constructor.");

            physicalDeviceInfo = new PhysicalDeviceInfo();
            // Refresh runs before the add/remove handlers are attached, so ServiceObjects is
            // filled before any plug-and-play callback looks up matches.
            Refresh();

            physicalDeviceInfo.OnDeviceAddedHandler += this.OnDeviceAddedEventHandler;
            physicalDeviceInfo.OnDeviceRemovedHandler += this.OnDeviceRemovedEventHandler;

            // Not one-shot: the callback runs whenever ecrExplorersEvent is set and otherwise
            // every ten minutes on timeout, dropping weak references whose explorer was collected;
            // exceptions are logged so they never escape the pool thread.
            ThreadPool.RegisterWaitForSingleObject(this.ecrExplorersEvent,
                (state, timedOut) =>
                {
                    try
                    {
                        lock (this.ecrExplorerSyncRoot)
                        {
                            for (int i = this.ecrExplorers.Count - 1; i >= 0; i--)
                            {
                                if ((this.ecrExplorers[i].Target as EcrExplorer) == null)
                                {
                                    this.ecrExplorers.RemoveAt(i);
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        Logger.Warn("Explorer", "Exception caught while cleaning up EcrExplorer cache.  " + e.ToString());
                    }
                },
                null, new TimeSpan(0, 10, 0), false);

            Logger.Info("Explorer", "Leaving Explorer constructor.");
        }

        public void OnDeviceAddedEventHandler(object source, PhysicalDeviceChangedEventArgs e)
        {
            Logger.Info("Explorer", "Entering OnDeviceAddedEventHandler()");

            // When no service object claims the added device the collection is empty and
            // RaiseEvent does nothing.
            DeviceCollection devs = GetDevicesByHardwareIds(e.Device);
            Logger.Info("Explorer", devs.Count.ToString(CultureInfo.InvariantCulture) + " matching service objects found.");

            this.RaiseEvent(devs, true);

            Logger.Info("Explorer", "Leaving OnDeviceAddedEventHandler()");
        }

        public void OnDeviceRemovedEventHandler(object source, PhysicalDeviceChangedEventArgs e)
        {
            Logger.Info("Explorer", "Entering OnDeviceRemovedEventHandler()");

            DeviceCollection devs = GetDevicesByHardwareIds(e.Device);
            Logger.Info("Explorer", devs.Count.ToString(CultureInfo.InvariantCulture) + " matching service objects found.");

            this.RaiseEvent(devs, false);

            Logger.Info("Explorer", "Leaving OnDeviceRemovedEventHandler()");
        }

        /// <summary>
        /// For each matching DeviceInfo, notifies first every tracked EcrDevice that IsDeviceInfoOf
        /// reports as its own, then every live EcrExplorer. Both lists are copied under their locks
        /// and handlers run after the locks are released, so a handler that registers an explorer
        /// or creates a device does not wait on them.
        /// </summary>
        internal void RaiseEvent(DeviceCollection devices, bool isDeviceAddedEvent)
        {
            if (devices.Count > 0)
            {
                var ecrDevices = new List<EcrDevice>();

                List<EcrExplorer> explorersCopy = new List<EcrExplorer>(this.ecrExplorers.Count);
                // Stays null unless an explorer asks to stop, so the cleanup lock is taken again
                // only when needed.
                List<EcrExplorer> badExplorers = null;

                lock (this.ecrExplorerSyncRoot)
                {
                    if (this.ecrExplorers.Count > 0)
                    {
                        // Walks backwards so RemoveAt of a collected entry does not shift indexes
                        // still to be visited; the copy therefore holds explorers in reverse
                        // registration order.
                        for (int i = this.ecrExplorers.Count - 1; i >= 0; i--)
                        {
                            EcrExplorer explorer = this.ecrExplorers[i].Target as EcrExplorer;
                            if (explorer != null)
                            {
                                explorersCopy.Add(explorer);
                                explorer = (EcrExplorer)null;
                            }
                            else
                            {
                                Logger.Info("Explorer", "EcrExplorer object was GC'd - unhooking it.");
                                this.ecrExplorers.RemoveAt(i);
                            }
                        }
                    }
                }

                lock (loadedServiceObjectsSyncRoot)
                {
                    for (int x = _CreatedServiceObjects.Count - 1; x >= 0; x--)
                    {
                        EcrDevice ecrdev = _CreatedServiceObjects[x].Target as EcrDevice;
                        if (ecrdev == null)
                        {
                            _CreatedServiceObjects.RemoveAt(x);
                        }
                        else
                        {
                            ecrDevices.Add(ecrdev);
                            ecrdev = (EcrDevice)null;
                        }
                    }
                }

                foreach (DeviceInfo dev in devices)
                {
                    Logger.Info("Explorer", "Firing a " + (isDeviceAddedEvent ? "DeviceAddedEvent" : "DeviceRemovedEvent")
                        + " for service object name=" + dev.ServiceObjectName);

                    DeviceChangedEventArgs e = new DeviceChangedEventArgs(dev);

                    foreach (EcrDevice ecrdev in ecrDevices)
                    {
                        if (dev.IsDeviceInfoOf(ecrdev))
                        {
                            if (isDeviceAddedEvent)
                            {
                                ecrdev.RaiseDeviceAddedEvent(e);
                            }
                            else
                            {
                                ecrdev.RaiseDeviceRemovedEvent(e);
                            }
                        }
                    }

                    foreach (EcrExplorer explorer in explorersCopy)
                    {
                        bool bContinue; // Whether or not to continue firing the event.
                        if (isDeviceAddedEvent)
                        {
                            bContinue = explorer.FireDeviceAddedEvent(e);
                        }
                        else
                        {
                            bContinue = explorer.FireDeviceRemovedEvent(e);
                        }
                        // A false return marks the explorer for removal, but it still receives
                        // events for the remaining devices in this call because explorersCopy is
                        // left unchanged.
                        if (!bContinue)
                        {
                            if (badExplorers == null)
                            {
                                badExplorers = new List<EcrExplorer>();
                            }
                            badExplorers.Add(explorer);
                        }
                    }
                }
                {   // Cleanup
                    if (badExplorers != null)
                    {
                        lock (this.ecrExplorerSyncRoot)
                        {
                            // Removes entries that were collected or marked, stopping early once
                            // badExplorers is emptied; with three registrations where the last
                            // returned false, the first step from the end removes it and exits.
                            for (int i = this.ecrExplorers.Count - 1; i >= 0 && badExplorers.Count > 0; i--)
                            {
                                EcrExplorer explorer = this.ecrExplorers[i].Target as EcrExplorer;
                                if (explorer == null || badExplorers.Contains(explorer))
                                {
                                    this.ecrExplorers.RemoveAt(i);
                                    if (explorer != null)
                                    {
                                        badExplorers.Remove(explorer);
                                    }
                                }
                                explorer = null;
                            }
                        }
                    }
                    explorersCopy = null;
                    badExplorers = null;
                    ecrDevices = null;
                }
            }
        }

        /// <summary>
        /// Rebuilds the HID device list, rescans service object assemblies and publishes the new
        /// collection atomically. Clearing _CreatedServiceObjects means instances created earlier
        /// no longer receive events from RaiseEvent and are no longer reused when resolving shared
        /// paths.
        /// </summary>
        public void Refresh()
        {
            physicalDeviceInfo.BuildDeviceList(Lanvarel.HidLibrary.Win32Usb.HIDGuid);

            // Scan for all ECR objects
            ServiceObjectCollection scs = Explorer.ScanForSOAssemblies();

            Interlocked.Exchange<ServiceObjectCollection>(ref this.ServiceObjects, scs);

            _CreatedServiceObjects.Clear();
        }

        /// <summary>
        /// Scans service object assemblies inside a separate AppDomain whose evidence places it in
        /// the MyComputer zone, whose permissions come from the policy for that evidence, and whose
        /// base directory matches the current domain. Logger.SetLogger is given the new domain
        /// before AssemblyLoader is created there, the domain is unloaded in every outcome, and a
        /// failure is logged and rethrown.
        /// </summary>
        public static ServiceObjectCollection ScanForSOAssemblies()
        {
            Evidence localEvidence = new Evidence(new object[] { new Zone(System.Security.SecurityZone.MyComputer) }, new object[0]);
            System.Security.PermissionSet permSet = System.Security.SecurityManager.ResolvePolicy(localEvidence);
            AppDomainSetup domSetup = new AppDomainSetup();
            domSetup.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory;
            AppDomain domain = AppDomain.CreateDomain("AssemblyLoader", localEvidence, domSetup, permSet, null);
            try
            {
                Logger.SetLogger(domain);

                AssemblyLoader loader = (AssemblyLoader)domain.CreateInstanceAndUnwrap(Assembly.GetExecutingAssembly().FullName,
                    typeof(AssemblyLoader).ToString());

                ServiceObjectCollection scs = loader.Scan();

                foreach (ServiceObjectInfo info in scs)
                {
                    try
                    {

                    }
                    catch (Exception e)
                    {
                        Logger.Warn("Explorer",
                            "Failed to initialize Pnp for service object: " + info.Name +
                            " - Skipping it.\r\nMessage: " + e.Message, true);
                    }
                }

                return scs;
            }
            catch (Exception e)
            {
                Logger.Error("Explorer", e.Message);
                throw;
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        /// <summary>
        /// One physical device path with every Device candidate that claims it; the path comes from
        /// the first candidate.
        /// </summary>
        internal class LinkedPhysicalDevice : PhysicalDevice
        {
            public List<Device> devices = new List<Device>();

            public LinkedPhysicalDevice(Device info)
                : base(info.physicalDevice.DevicePath)
            {
                devices.Add(info);
            }
        }

        internal class SafeDeviceCollection : System.Collections.ReadOnlyCollectionBase
        {
            public LinkedPhysicalDevice this[int index]
            {
                get { return ((LinkedPhysicalDevice)InnerList[index]); }
            }
            public bool Contains(LinkedPhysicalDevice value)
            {
                return InnerList.Contains(value);
            }
            public void CopyTo(LinkedPhysicalDevice[] array, int index)
            {
                InnerList.CopyTo(array, index);
            }
            public int IndexOf(LinkedPhysicalDevice value)
            {
                return InnerList.IndexOf(value);
            }
            /// <summary>
            /// Returns -1 when a group with the same path (ordinal, case-sensitive comparison)
            /// already exists and the candidate joins it, otherwise the index of a new group.
            /// </summary>
            internal int Add(Device info)
            {
                foreach (LinkedPhysicalDevice linkedSO in InnerList)
                {
                    if (linkedSO.DevicePath == info.physicalDevice.DevicePath)
                    {
                        linkedSO.devices.Add(info);
                        return -1;
                    }
                }

                return InnerList.Add(new LinkedPhysicalDevice(info));
            }
            /// <summary>
            /// Reduces each group to the Devices returned: a lone candidate is taken as is, while a
            /// path claimed by several service objects is resolved by probing. Example: two
            /// candidates with SOCompVersion 1.2 and 1.3 on a device that reports FwVersion 1.3
            /// yield only the second.
            /// </summary>
            public DeviceCollection GetDevices()
            {
                Logger.Info("SafeDeviceCollection", "In GetDevices.");

                DeviceCollection safeDevices = new DeviceCollection();
                bool proceedWithNextPhDev;
                foreach (LinkedPhysicalDevice linkedPhysicalDevice in InnerList)
                {
                    if (linkedPhysicalDevice.devices.Count == 1)
                    {
                        safeDevices.Add(linkedPhysicalDevice.devices[0]);
                    }
                    else if (linkedPhysicalDevice.devices.Count > 1)
                    {
                        // First, determine if any of the EcrDevice objects for this physical device exist in our cache.
                        // If so, do not create a new instance but instead just use the one that already exists.
                        proceedWithNextPhDev = false; // Assume no matches.
                        // A live tracked EcrDevice whose HardwarePath equals this path, ignoring
                        // case, settles the choice: its own device info is reused and nothing is
                        // probed.
                        foreach (WeakReference wr in _CreatedServiceObjects)
                        {
                            if (wr.IsAlive)
                            {
                                if (0 == string.Compare(
                                    ((EcrDevice)wr.Target).deviceInfo.HardwarePath,
                                    linkedPhysicalDevice.DevicePath,
                                    StringComparison.OrdinalIgnoreCase))
                                {
                                    safeDevices.Add(((EcrDevice)wr.Target).deviceInfo);
                                    proceedWithNextPhDev = true;
                                    break;
                                }
                            }
                        }
                        if (proceedWithNextPhDev)
                        {
                            continue;
                        }

                        // New device.  Create an instance and determine if it works.
                        Device deviceWithVersionExact = null;
                        int safeCountBefore = safeDevices.Count;

                        // Every candidate is probed, so several may be added for one path.
                        // Exceptions from creating or opening are swallowed; a candidate counts
                        // only if an instance exists and its FwVersion equals the candidate's
                        // SOCompVersion, and each instance is closed again. The private
                        // CreateInstance overload keeps these probes out of
                        // _CreatedServiceObjects.
                        foreach (Device info in linkedPhysicalDevice.devices)
                        {
                            EcrDevice ecr = null;
                            try
                            {
                                EcrExplorer.CreatingDeviceInfo = info;
                                ecr = Explorer.CreateInstance(info.objectInfo);
                                // The last candidate with exactly this version is remembered as a
                                // fallback, even if opening it then fails.
                                if(info.SOCompVersion == new Version("1.0.000"))
                                    deviceWithVersionExact = info;
                                ecr.Open();
                            }
                            catch { }
                            finally
                            {
                                Logger.Info("SafeDeviceCollection", "info.SOCompVersion = " + info.SOCompVersion);

                                if (ecr != null)
                                {
                                    Logger.Info("SafeDeviceCollection", "ecr.FwVersion = " + ecr.FwVersion);

                                    if (info.SOCompVersion == ecr.FwVersion)
                                    {
                                        Logger.Info("SafeDeviceCollection", "Version match.  Add " + info.ToString());
                                        safeDevices.Add(info);
                                    }

                                    ecr.Close();
                                }
                            }
                        }
                        // Used only when no candidate matched its firmware; without a fallback the
                        // path contributes nothing.
                        if (safeDevices.Count == safeCountBefore && deviceWithVersionExact != null)
                        {
                            safeDevices.Add(deviceWithVersionExact);
                        }
                    }
                }

                Logger.Info("SafeDeviceCollection", "Leaving GetDevices().");
                return safeDevices;
            }
        }

        /// <summary>
        /// Lists installed devices claimed through service object hardware id ranges. A device
        /// inside several ranges, or claimed by several service objects, yields several candidates
        /// on one path, which SafeDeviceCollection groups and resolves.
        /// </summary>
        public DeviceCollection GetDevices()
        {
            Logger.Info("Explorer", "GetDevices");

            ServiceObjectCollection sos = null;
            // Takes the current reference once, so a concurrent Refresh does not change the
            // collection being enumerated.
            System.Threading.Interlocked.Exchange(ref sos, this.ServiceObjects);
            SafeDeviceCollection safeDevices = new SafeDeviceCollection();

            foreach (ServiceObjectInfo so in sos)
            {
                Logger.Info("Explorer", "Service object: name= " + so.Name);

                if (so.HardwareIds.Count > 0)
                {
                    Logger.Info("Explorer", "Enumerating hardware id ranges");
                    foreach (HardwareId range in so.HardwareIds)
                    {
                        Logger.Info("Explorer", "Hardware id range: from='" + range.From + "', to='" + range.To
                            + "'. Enumerating physical devices.");

                        // Enumerate devices.
                        foreach (PhysicalDevice phDev in physicalDeviceInfo.GetInstalledDevices(range.From, range.To))
                        {
                            safeDevices.Add(new Device(so, phDev, phDev.DevicePath));
                        }
                    }
                }
            }
            Logger.Info("Explorer", "Leaving GetDevices().");
            return (safeDevices.GetDevices());
        }

        /// <summary>
        /// Finds the service objects claiming the device from a plug-and-play event. Each
        /// contributes at most one candidate: the first of its ranges containing any of the
        /// device's hardware ids ends the search for that service object.
        /// </summary>
        private DeviceCollection GetDevicesByHardwareIds(PhysicalDevice phDevice)
        {
            Logger.Info("Explorer", "Entering GetDevicesByHardwareIds(). Searching for SO's with the following hardware id's:");
            foreach (string hardwareId in phDevice.HardwareIds)
            {
                Logger.Info("Explorer", "   Id: " + hardwareId);
            }

            SafeDeviceCollection safeDevices = new SafeDeviceCollection();

            ServiceObjectCollection sos = null;
            System.Threading.Interlocked.Exchange(ref sos, this.ServiceObjects);

            // Ok. We have hardware id strings in phDevice.
            // Now go through SO list and detect if any hardware id from any SO matches.            
            foreach (ServiceObjectInfo so in sos)
            {
                if (so.HardwareIds.Count == 0) continue;

                foreach (HardwareId soHwdStrRange in so.HardwareIds)
                {
                    // Compare the range
                    bool bDevFound = false;
                    foreach (string hwdStr in phDevice.HardwareIds)
                    {
                        if (PhysicalDeviceInfo.IsIdInRange(hwdStr, soHwdStrRange.From, soHwdStrRange.To))
                        {
                            Logger.Info("Explorer", "Found a match: " + so.Name + " From: " + soHwdStrRange.From + " To: " + soHwdStrRange.To);
                            safeDevices.Add(new Device(so, phDevice, phDevice.DevicePath));
                            bDevFound = true;
                            break;
                        }
                    }

                    if (bDevFound)
                    {
                        break;
                    }
                }
            }

            Logger.Info("Explorer", "Leaving GetDevicesByHardwareIds()");
            return safeDevices.GetDevices();
        }

        /// <summary>
        /// Loads the assembly at the recorded path and instantiates the named class through its
        /// default constructor; Assembly.CreateInstance yields null when the class is not found,
        /// and the result is not tracked.
        /// </summary>
        private static EcrDevice CreateInstance(ServiceObjectInfo info)
        {
            Assembly assembly = Assembly.LoadFrom(info.Assembly.Path);
            Logger.Info("Explorer", "Creating an instance of " + info.Class);
            return (EcrDevice)assembly.CreateInstance(info.Class);
        }

        /// <summary>
        /// The DeviceInfo must be a Device, since it is cast to reach its service object info.
        /// Instances that were created are added weakly to _CreatedServiceObjects under
        /// loadedServiceObjectsSyncRoot, which makes them receive device events and be reused
        /// during later path resolution.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0", Justification = "device cannot be null. This is checked when the method is called. The compiler gets it wrong because there's a try/finally.")]
        public static EcrDevice CreateInstance(DeviceInfo device)
        {
            try
            {
                Logger.Info("Explorer", "Entering CreateInstance()");

                if (device == null) throw new ArgumentNullException("device");

                EcrDevice ecr;

                ServiceObjectInfo info = ((Device)device).objectInfo;

                {
                    Logger.Info("Explorer", "This is not a legacy component. Loading assembly " + info.Assembly.Path);
                    ecr = Explorer.CreateInstance(info);
                }

                if (ecr != null)
                {
                    lock (loadedServiceObjectsSyncRoot)
                    {
                        _CreatedServiceObjects.Add(new WeakReference(ecr));
                    }
                }
                return ecr;
            }
            finally
            {
                Logger.Info("Explorer", "Leaving CreateInstance()");
            }
        }

        /// <summary>
        /// Registers an explorer without keeping it alive, so it receives events only while
        /// referenced elsewhere; setting the event wakes the cleanup callback, so each registration
        /// also prunes collected entries.
        /// </summary>
        public void SetEventHandlers(EcrExplorer explorer)
        {
            lock (this.ecrExplorerSyncRoot)
            {
                this.ecrExplorers.Add(new WeakReference(explorer));

                this.ecrExplorersEvent.Set(); // Awaken the WaitHandle that periodically cleans up the cache.
            }
        }

        /// <summary>
        /// Returns the single static instance; no new Explorer is built here.
        /// </summary>
        public static Explorer CreateExplorer()
        {
            Logger.Info("Explorer", "In CreateExplorer.");
            return Explorer.s_explorer;
        }
    }
}
