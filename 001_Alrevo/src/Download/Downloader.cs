/*
 * Opens a Bluetooth LE connection from the given options and, on success, hands those options to
 * the background worker that carries out the download. A blank MAC calls the parameterless
 * Connect; any other MAC is connected to directly after a 500 ms pause. A non-BLE transport, or a
 * platform without BLE support, yields DC_STATUS_UNSUPPORTED. Any status other than success closes
 * the device, logs the status and raises the error and complete events.
 */
namespace Alrevo.Download
{

    public partial class Downloader : DownloadBase
    {




        public async System.Threading.Tasks.Task<dc_status_t> DownloadAsync(DeviceOptions deviceOptions)
        {



            dc_status_t result;

            if (deviceOptions.SelectedTransport == dc_transport_t.DC_TRANSPORT_BLE && BluetoothLE.IsSupported())
            {
                if (deviceOptions.SelectedMAC == "")
                {
                    result = (dc_status_t)await ConnectBLE.Connect();
                }
                else
                {
                    await System.Threading.Tasks.Task.Delay(500); // BLE wait xG4
                    result = (dc_status_t)await ConnectBLE.Connect(deviceOptions.SelectedMAC);
                }
            }
            else
            {
                result = dc_status_t.DC_STATUS_UNSUPPORTED;
            }

            if (result == dc_status_t.DC_STATUS_SUCCESS)
            {
                // If the worker is already running, nothing new starts and success is still
                // returned; calling RunWorkerAsync while busy would throw
                // InvalidOperationException.
                if ((BWorker.IsBusy == false))
                {
                    BWorker.RunWorkerAsync(deviceOptions);
                }
            }
            else
            {
                this.CloseDevice();
                this.WriteErrorLog("ERROR: " + result.ToString());

                // Each handler is copied to a local before the null check, so an unsubscribe
                // between the check and the call cannot cause a null invocation.
                var ev = DownloadErrorEvent;
                if (ev != null) ev(result);

                var evc = DownloadCompleteEvent;
                if (evc != null) evc(result);
            }

            return result;
        }
    }
}
