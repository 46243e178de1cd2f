/*
 * Wraps a GeoFramework NmeaInterpreter and the static Devices detection service, re-raising
 * readings through this class's own events and turning exceptions into ErrorReceived calls instead
 * of throwing. StartTracking either starts the reader at once, when GPS devices are already known,
 * or begins detection. When detection runs, DeviceDetected starts the reader on each GPS device it
 * finds, and DeviceDetectionCompleted raises NoDeviceFound if none turned up. Each reading kind
 * has a Received and a Changed source on the interpreter, and both feed the same public event
 * after empty and invalid values are dropped.
 */
using System;
using GeoFramework;
using Microsoft.VisualBasic;
using GeoFramework.Gps;
using GeoFramework.Gps.IO;
using GeoFramework.Gps.Nmea;

namespace Alrevo.Tools {

    public class GPS {
        public delegate void PositionReceivedEventHandler(GeoFramework.Position Pos);
        public delegate void AltitudeReceivedEventHandler(GeoFramework.Distance Altitude);
        public delegate void BearingReceivedEventHandler(GeoFramework.Azimuth Bearing);
        public delegate void ErrorReceivedEventHandler(string Message);
        public delegate void NoDeviceFoundEventHandler();
        public delegate void SpeedReceivedEventHandler(GeoFramework.Speed Vel);
        public delegate void StatusChangedEventHandler(string Message);

        /// <summary>
        /// Backing delegates for the custom event accessors below; each stays null until something
        /// subscribes, which is why every raise is guarded by a null check.
        /// </summary>
        private PositionReceivedEventHandler PositionReceivedEvent;
        private AltitudeReceivedEventHandler AltitudeReceivedEvent;
        private SpeedReceivedEventHandler SpeedReceivedEvent;
        private BearingReceivedEventHandler BearingReceivedEvent;
        private StatusChangedEventHandler StatusChangedEvent;
        private ErrorReceivedEventHandler ErrorReceivedEvent;
        private NoDeviceFoundEventHandler NoDeviceFoundEvent;

        public event PositionReceivedEventHandler PositionReceived {
            add { PositionReceivedEvent += value; }
            remove { PositionReceivedEvent -= value; }
        }

        public event AltitudeReceivedEventHandler AltitudeReceived {
            add { AltitudeReceivedEvent += value; }
            remove { AltitudeReceivedEvent -= value; }
        }

        public event SpeedReceivedEventHandler SpeedReceived {
            add { SpeedReceivedEvent += value; }
            remove { SpeedReceivedEvent -= value; }
        }

        public event BearingReceivedEventHandler BearingReceived {
            add { BearingReceivedEvent += value; }
            remove { BearingReceivedEvent -= value; }
        }

        public event StatusChangedEventHandler StatusChanged {
            add { StatusChangedEvent += value; }
            remove { StatusChangedEvent -= value; }
        }

        public event ErrorReceivedEventHandler ErrorReceived {
            add { ErrorReceivedEvent += value; }
            remove { ErrorReceivedEvent -= value; }
        }

        public event NoDeviceFoundEventHandler NoDeviceFound {
            add { NoDeviceFoundEvent += value; }
            remove { NoDeviceFoundEvent -= value; }
        }

        public delegate void DelgPositionReceived(GeoFramework.Position Pos);

        public delegate void DelgStatusChanged(string Message);

        private NmeaInterpreter _m_GpsReader;

        /// <summary>
        /// The setter detaches all eight handlers from the previous interpreter before storing the
        /// new one and then attaches them again. A replaced reader therefore stops calling into
        /// this object, and no reader is wired twice. Assigning null only detaches.
        /// </summary>
        private NmeaInterpreter m_GpsReader {
            get { return _m_GpsReader; }

            set {
                if (_m_GpsReader != null) {
                    _m_GpsReader.BearingReceived -= m_GpsReader_BearingReceived;
                    _m_GpsReader.BearingChanged -= m_GpsReader_BearingChanged;
                    _m_GpsReader.SpeedReceived -= m_GpsReader_SpeedReceived;
                    _m_GpsReader.SpeedChanged -= m_GpsReader_SpeedChanged;
                    _m_GpsReader.AltitudeReceived -= m_GpsReader_AltitudeReceived;
                    _m_GpsReader.AltitudeChanged -= m_GpsReader_AltitudeChanged;
                    _m_GpsReader.PositionReceived -= m_GpsReader_PositionReceived;
                    _m_GpsReader.PositionChanged -= m_GpsReader_PositionChanged;
                }

                _m_GpsReader = value;

                if (_m_GpsReader != null) {
                    _m_GpsReader.BearingReceived += m_GpsReader_BearingReceived;
                    _m_GpsReader.BearingChanged += m_GpsReader_BearingChanged;
                    _m_GpsReader.SpeedReceived += m_GpsReader_SpeedReceived;
                    _m_GpsReader.SpeedChanged += m_GpsReader_SpeedChanged;
                    _m_GpsReader.AltitudeReceived += m_GpsReader_AltitudeReceived;
                    _m_GpsReader.AltitudeChanged += m_GpsReader_AltitudeChanged;
                    _m_GpsReader.PositionReceived += m_GpsReader_PositionReceived;
                    _m_GpsReader.PositionChanged += m_GpsReader_PositionChanged;
                }
            }
        }

        public GPS() {
            // Assigned through the property rather than the field, so that the interpreter's
            // events get wired to the handlers below.
            m_GpsReader = new GeoFramework.Gps.Nmea.NmeaInterpreter();
            // Devices is static, so these subscriptions are shared state: any GPS instance reacts
            // to detection begun by any other.
            Devices.DeviceDetected += DeviceDetected;
            Devices.DeviceDetectionStarted += DeviceDetectionStarted;
            Devices.DeviceDetectionCompleted += DeviceDetectionCompleted;
        }

        /// <summary>
        /// Returns the same interpreter whose events this class already forwards, so callers can
        /// read its state directly.
        /// </summary>
        public NmeaInterpreter GPSReader {
            get { return m_GpsReader; }
        }

        public void StartTracking() {
            try {
                // With no known GPS device, detection is started and this call returns; the reader
                // is started later in DeviceDetected. Otherwise Start is called with no device
                // argument.
                if (Devices.GpsDevices.Count == 0) {
                    Devices.BeginDetection();
                }
                else
                    m_GpsReader.Start();
            }
            catch (Exception ex) {
                // With no ErrorReceived subscriber the exception is dropped silently, and the same
                // holds in the Pause, Resume and Stop methods below.
                if (ErrorReceivedEvent != null) ErrorReceivedEvent(ex.Message);
            }
        }

        /// <summary>
        /// Pause, Resume and Stop pass straight to the interpreter and follow StartTracking's
        /// pattern of reporting exceptions through ErrorReceived.
        /// </summary>
        public void PauseTracking() {
            try {
                m_GpsReader.Pause();
            }
            catch (Exception ex) {
                if (ErrorReceivedEvent != null) ErrorReceivedEvent(ex.Message);
            }
        }

        public void ResumeTracking() {
            try {
                m_GpsReader.Resume();
            }
            catch (Exception ex) {
                if (ErrorReceivedEvent != null) ErrorReceivedEvent(ex.Message);
            }
        }

        public void StopTracking() {
            try {
                m_GpsReader.Stop();
            }
            catch (Exception ex) {
                if (ErrorReceivedEvent != null) ErrorReceivedEvent(ex.Message);
            }
        }

        private void DeviceDetected(object sender, DeviceEventArgs e) {
            // Runs for every device the detector reports; devices that are not GPS devices are
            // ignored.
            if (e.Device.IsGpsDevice == true) {
                // The status is raised before the start attempt, so it appears even when Start
                // then fails and ErrorReceived follows.
                if (StatusChangedEvent != null) StatusChangedEvent("Get Position...");
                try {
                    m_GpsReader.Start(e.Device);
                }
                catch (Exception ex) {
                    if (ErrorReceivedEvent != null) ErrorReceivedEvent(ex.Message);
                }
            }
        }

        private void DeviceDetectionStarted(object sender, EventArgs e) {
            if (StatusChangedEvent != null) StatusChangedEvent("Searching GPS...");
        }

        private void DeviceDetectionCompleted(object sender, EventArgs e) {
            // Checks the device count rather than whether the reader actually started, so a found
            // device that failed to start raises no NoDeviceFound.
            if (Devices.GpsDevices.Count == 0) {
                if (NoDeviceFoundEvent != null) NoDeviceFoundEvent();
            }
        }

        private void DeviceDetectionAttemptFailed(object sender, DeviceDetectionExceptionEventArgs e) {
        }

        /// <summary>
        /// A position reaches PositionReceived only if it is neither empty nor invalid. This
        /// handler and the Received one below raise the same event, so a subscriber can get one
        /// call from each source.
        /// </summary>
        private void m_GpsReader_PositionChanged(object sender, PositionEventArgs e) {
            if (!e.Position.IsEmpty) {
                if (e.Position.IsInvalid == false) {
                    if (PositionReceivedEvent != null) PositionReceivedEvent(e.Position);
                }
            }
        }

        private void m_GpsReader_PositionReceived(object sender, PositionEventArgs e) {
            if (!e.Position.IsEmpty) {
                if (e.Position.IsInvalid == false) {
                    if (PositionReceivedEvent != null) PositionReceivedEvent(e.Position);
                }
            }
        }

        /// <summary>
        /// Altitude follows the same filter: an empty or invalid distance is dropped, and both
        /// interpreter sources raise AltitudeReceived.
        /// </summary>
        private void m_GpsReader_AltitudeChanged(object sender, DistanceEventArgs e) {
            if (!e.Distance.IsEmpty) {
                if (e.Distance.IsInvalid == false) {
                    if (AltitudeReceivedEvent != null) AltitudeReceivedEvent(e.Distance);
                }
            }
        }

        private void m_GpsReader_AltitudeReceived(object sender, DistanceEventArgs e) {
            if (!e.Distance.IsEmpty) {
                if (e.Distance.IsInvalid == false) {
                    if (AltitudeReceivedEvent != null) AltitudeReceivedEvent(e.Distance);
                }
            }
        }

        /// <summary>
        /// Speeds are filtered the same way before SpeedReceived; this handler and the next share
        /// that event.
        /// </summary>
        private void m_GpsReader_SpeedChanged(object sender, SpeedEventArgs e) {
            if (!e.Speed.IsEmpty) {
                if (e.Speed.IsInvalid == false) {
                    if (SpeedReceivedEvent != null) SpeedReceivedEvent(e.Speed);
                }
            }
        }

        private void m_GpsReader_SpeedReceived(object sender, SpeedEventArgs e) {
            if (!e.Speed.IsEmpty) {
                if (e.Speed.IsInvalid == false) {
                    if (SpeedReceivedEvent != null) SpeedReceivedEvent(e.Speed);
                }
            }
        }

        /// <summary>
        /// Bearings that are empty or invalid are dropped; both the Changed and Received sources
        /// raise BearingReceived.
        /// </summary>
        private void m_GpsReader_BearingChanged(object sender, AzimuthEventArgs e) {
            if (!e.Azimuth.IsEmpty) {
                if (e.Azimuth.IsInvalid == false) {
                    if (BearingReceivedEvent != null) BearingReceivedEvent(e.Azimuth);
                }
            }
        }

        private void m_GpsReader_BearingReceived(object sender, AzimuthEventArgs e) {
            if (!e.Azimuth.IsEmpty) {
                if (e.Azimuth.IsInvalid == false) {
                    if (BearingReceivedEvent != null) BearingReceivedEvent(e.Azimuth);
                }
            }
        }
    }
}
