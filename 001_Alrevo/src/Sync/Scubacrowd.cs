/*
 * Syncs the local dive logbook with a remote dive service over a signed JSON web API. Each public
 * entry point records a command name and starts one shared BackgroundWorker, whose DoWork handler
 * logs in once, then either fetches the dive summary list, downloads chosen dives into the Logbook
 * table, or uploads local dives one at a time. Each request is signed with HMAC-SHA256 headers
 * built just before it is sent. Worker progress and completion are turned into the base class's
 * events, and a non-empty worker result is treated as an error message.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Net;
using System.Runtime.CompilerServices;
using Alrevo.Converter;

namespace Alrevo.Sync
{
    #region Using/Class
    /// <summary>
    /// Holds per-instance session state: the login user ID, the derived signing token and the
    /// current command, all read by the worker thread.
    /// </summary>
    public class Scubacrowd : WebAPI
    {
        /// <summary>
        /// HMAC of the API key keyed by the secret key, made once in the constructor and used as
        /// the signing key for every request.
        /// </summary>
        private string UserToken;
        /// <summary>
        /// Remote user ID. -1 means not logged in, which makes the next worker run perform a login
        /// first.
        /// </summary>
        private int UserID;
        /// <summary>
        /// Name of the operation for the next worker run. DoWork picks the branch from it, and
        /// RunWorkerCompleted uses it to choose which completion events to raise.
        /// </summary>
        private string Command;

        private string m_SecretKey;
        private bool m_SaveJSON;
        /// <summary>
        /// Maps each downloaded dive's UUID to its dive date, rebuilt by every list download and
        /// used to drop duplicate UUIDs.
        /// </summary>
        private Dictionary<Guid, DateTime> m_IndexList;

        private System.ComponentModel.BackgroundWorker _BWorker;
        private System.ComponentModel.BackgroundWorker BWorker
        {
            get
            {
                return _BWorker;
            }

            // Swapping the worker unhooks the three handlers from the old instance before hooking
            // them to the new one, so a replaced worker can no longer call back into this object.
            // The Synchronized attribute locks the instance during the swap.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (_BWorker != null)
                {
                    _BWorker.RunWorkerCompleted -= BWorker_RunWorkerCompleted;
                    _BWorker.ProgressChanged -= BWorker_ProgressChanged;
                    _BWorker.DoWork -= BWorker_DoWork;
                }

                _BWorker = value;
                if (_BWorker != null)
                {
                    _BWorker.RunWorkerCompleted += BWorker_RunWorkerCompleted;
                    _BWorker.ProgressChanged += BWorker_ProgressChanged;
                    _BWorker.DoWork += BWorker_DoWork;
                }
            }
        }

        public Dictionary<Guid, DateTime> IndexList
        {
            get
            {
                return m_IndexList;
            }
            set
            {
                m_IndexList = value;
            }
        }
        public string SecretKey
        {
            get
            {
                return m_SecretKey;
            }
        }
        public bool SaveJSON
        {
            get
            {
                return m_SaveJSON;
            }
            set
            {
                m_SaveJSON = value;
            }
        }

        #endregion

        #region New

        /// <summary>
        /// The worker must be assigned through the property, not the field, so that its event
        /// handlers get attached.
        /// </summary>
        public Scubacrowd()
        {
            BWorker = new System.ComponentModel.BackgroundWorker();
            m_IndexList = new Dictionary<Guid, DateTime>();

            m_APIUrl = "http://api.scubacrowd.com";
            m_APIKey = "YOUR_API_KEY";
            m_SecretKey = "YOUR_SECRET_KEY";
            m_Website = "http://www.scubacrowd.com";
            m_RegisterUrl = "http://www.scubacrowd.com/#ModalRegister";
            m_ProfileUrl = Settings.GetString("Sync", "ScubacrowdUserUrl", "http://www.scubacrowd.com");
            m_WebsiteName = "Scubacrowd";
            m_ErrorLog = Common.AppDataPath + "ScubacrowdError.txt";
            m_SaveJSON = false;

            // set BackgroundWorker properties
            BWorker.WorkerReportsProgress = true;
            // Cancellation is enabled, but DoWork never checks for a cancellation request, so a
            // started run always goes to its end.
            BWorker.WorkerSupportsCancellation = true;

            // Create Credentials
            UserToken = CreateToken(m_APIKey, m_SecretKey);
            // Starts logged out, so the first worker run of any command logs in.
            UserID = -1;
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Starts an asynchronous list download. If the worker is already busy, nothing new is
        /// started and no event is raised for this call.
        /// </summary>
        public void DownloadDiveList()
        {
            Command = "DownloadList";
            WebClientSettings();
            if (!BWorker.IsBusy)
            {
                BWorker.RunWorkerAsync();
            }
        }
        public void DownloadDives(List<Guid> IDs)
        {
            // An empty list returns before Command is changed or the worker is started, so no
            // completion event follows.
            if (IDs.Count == 0) return;
            Command = "DownloadDives";
            WebClientSettings();
            if (!BWorker.IsBusy)
            {
                // The ID list is passed as the worker argument and cast back to List<Guid> in
                // DoWork.
                BWorker.RunWorkerAsync(IDs);
            }
        }
        public void UploadDives(List<int> IDs)
        {
            if (IDs.Count == 0) return;
            Command = "UploadDives";
            WebClientSettings();
            if (!BWorker.IsBusy)
            {
                // Local logbook IDs go in as ints. DoWork casts the argument to List<int>, so the
                // two download and upload lists cannot be swapped.
                BWorker.RunWorkerAsync(IDs);
            }
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Prepares the shared WebClient for one request. It signs the text "METHOD date apikey
        /// path" with UserToken, using the UTC day as yyyy-MM-dd. The signature therefore depends
        /// on the HTTP method, the path and the current UTC date, so it must be rebuilt for each
        /// request.
        /// </summary>
        private void GetCredentials(string Method, string ApiFunction)
        {
            string RequestContent;
            string SecretKeyRequest;

            RequestContent = string.Format(Method + " {0} {1} {2}", DateTime.UtcNow.ToString("yyyy-MM-dd"), m_APIKey, ApiFunction);
            SecretKeyRequest = CreateToken(RequestContent, UserToken);

            // UTF-16 encoding is used both to decode DownloadString responses and to encode
            // UploadString bodies.
            WebC.Encoding = System.Text.Encoding.Unicode;
            // Headers are cleared first so that no header from an earlier request carries over
            // into this one.
            WebC.Headers.Clear();
            WebC.Headers[HttpRequestHeader.ContentType] = "application/json";
            WebC.Headers.Add("user-agent", m_UserAgent);
            WebC.Headers.Add("X-ApiAuth-ApiKey", m_APIKey);
            WebC.Headers.Add("Authorization", "Scubacrowd-ApiAuth " + SecretKeyRequest);
        }

        /// <summary>
        /// Builds an upload object from one local Logbook row joined with its Place for
        /// coordinates.
        /// </summary>
        private JSCDive GetDiveJSON(int ID)
        {
            JSCDive result = new JSCDive();
            DataRow row;
            Logbook.ProfileBuilder LBPB = new Logbook.ProfileBuilder();
            DateTime Divedate;

            Common.LogDB.LoadData("SELECT Place.Lat, Place.Lon, Logbook.* FROM Logbook " +
                                  "LEFT JOIN Place ON Logbook.PlaceID = Place.ID " +
                                  "WHERE Logbook.ID = " + ID.ToString(), "Logbook");

            // If the ID matches no row, or somehow more than one, the default object is returned.
            // Its fields are empty or zero and its ExternalId is Guid.Empty.
            if (Common.LogDB.DBTable.Rows.Count != 1) return result;
            row = Common.LogDB.DBTable.Rows[0];

            // Reformat as required
            Divedate = Format.CombineDateTime(row["Divedate"], row["Entrytime"]);
            result.UserId = UserID;
            object uuid = row["UUID"];
            // A missing UUID is sent as Guid.Empty instead of throwing on the cast.
            result.ExternalId = uuid == null || uuid is DBNull ? Guid.Empty : (Guid)uuid;
            result.DiveDate = Divedate;
            result.EntryTime = Divedate.ToString("HH:mm");
            result.Number = Format.ToNumericString(row["Number"]);
            result.Country = Format.ToNormalString(row["Country"]);
            result.City = Format.ToNormalString(row["City"]);
            result.DiveName = Format.ToNormalString(row["Place"]);
            result.DiveTime = Format.ToNumericDbl(row["Divetime"]);
            result.Depth = Format.ToNumericDbl(row["Depth"]);
            result.Buddy = Format.ToNormalString(row["Buddy"]);

            result.TankSize = Format.ToNumericDbl(row["Tanksize"]);
            result.InitPressure = Format.ToNumericDbl(row["PresS"]);
            result.EndPressure = Format.ToNumericDbl(row["PresE"]);
            result.Gas = Format.ToNormalString(row["Gas"]);
            result.Weather = Format.ToNormalString(row["Weather"]);
            result.Airtemp = Format.ToNumericDbl(row["Airtemp"]);
            result.WaterTemp = Format.ToNumericDbl(row["Watertemp"]);
            result.Weight = Format.ToNumericDbl(row["Weight"]);
            result.Deco = Format.ToBoolean(row["Deco"]);
            result.DecoStops = Format.ToNormalString(row["Decostops"]);
            result.DiveSuit = Format.ToNormalString(row["Divesuit"]);
            result.Computer = Format.ToNormalString(row["Computer"]);
            result.ProfileInt = Format.ToNumericInt(row["ProfileInt"]);
            result.Profile = Format.ToNormalString(row["Profile"]);
            result.Profile2 = Format.ToNormalString(row["Profile2"]);
            result.Profile3 = Format.ToNormalString(row["Profile3"]);
            result.Profile4 = Format.ToNormalString(row["Profile4"]);
            result.Profile5 = Format.ToNormalString(row["Profile5"]);
            result.Rate = Format.ToNumericInt(row["Rating"]);
            result.Divemaster = Format.ToNormalString(row["Divemaster"]);
            // Comments are stored locally as RTF and are converted to plain text for the service.
            result.Comments = RTF.ToText(Format.ToNormalString(row["Comments"]));

            // Latitude and Longitude must be done manually
            if (Format.ToNormalString(row["Lat"]) != "")
            {
                // Coordinates are stored as WGS84 text in Place and are only converted when
                // present, so a dive without a place keeps 0 for both.
                result.Latitude = Geo.WG84ToDouble(Convert.ToString(row["Lat"]));
            }
            if (Format.ToNormalString(row["Lon"]) != "")
            {
                result.Longitude = Geo.WG84ToDouble(Convert.ToString(row["Lon"]));
            }

            switch (Format.ToNumericInt(row["Entry"]))
            {
                case (int)Logbook.eEntryType.Shore: result.DiveAccess = "Shore"; break;
                case (int)Logbook.eEntryType.Boat: result.DiveAccess = "Boat"; break;
                // Entry types other than Shore and Boat are sent as an empty string, and so are
                // the unmapped visibility and water values below.
                default: result.DiveAccess = ""; break;
            }
            switch (Format.ToNumericInt(row["Visibility"]))
            {
                case (int)Logbook.eVisibility.Good: result.Visibility = "Good"; break;
                case (int)Logbook.eVisibility.Average: result.Visibility = "Average"; break;
                case (int)Logbook.eVisibility.Bad: result.Visibility = "Bad"; break;
                default: result.Visibility = ""; break;
            }
            switch (Format.ToNumericInt(row["Water"]))
            {
                case (int)Logbook.eWaterType.Salt: result.Water = "Salt"; break;
                case (int)Logbook.eWaterType.Fresh: result.Water = "Fresh"; break;
                default: result.Water = ""; break;
            }

            return result;
        }
        /// <summary>
        /// Rebuilds the inherited m_DiveList from the downloaded summaries. It keeps only the ID,
        /// UUID, number and date of each dive, and keeps only the first dive seen for each UUID.
        /// </summary>
        private void ParseDiveList(JSCDive[] Dives)
        {
            DateTime divedate;
            Logbook.Dive row;

            m_DiveList.Clear();
            m_IndexList.Clear();
            foreach (JSCDive d in Dives)
            {
                row = new Logbook.Dive();
                row.ID = d.Id;
                row.UUID = d.ExternalId;
                // A non-numeric dive number, for example an empty string, becomes 0.
                row.Number = Microsoft.VisualBasic.Information.IsNumeric(d.Number) ? Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(d.Number) : 0L;
                divedate = Format.CombineDateTime(d.DiveDate, d.EntryTime);
                row.Divedate = divedate;
                row.Entrytime = divedate;

                // If two entries share a UUID, the later one is dropped, so the index and the list
                // always hold the same dives.
                if (!m_IndexList.ContainsKey((Guid)row.UUID))
                {
                    m_DiveList.Add(row);
                    m_IndexList.Add((Guid)row.UUID, row.Divedate);
                }
            }
        }

        /// <summary>
        /// Inserts or updates one downloaded dive in the Logbook table, matching it to an existing
        /// row by UUID.
        /// </summary>
        private void ParseDive(JSCDive d)
        {
            DataRow row;
            bool Replace;
            DateTime divedate;
            System.Data.OleDb.OleDbDataAdapter adapter;
            DataSet data;
            DataTable table;

            // The GUID is formatted with the B specifier, which wraps it in braces, for example
            // {xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx}.
            Common.LogDB.LoadData("SELECT * FROM Logbook WHERE UUID=" + d.ExternalId.ToString("B"), "Logbook");
            data = Common.LogDB.DBDataSet;
            table = data.Tables[0];
            adapter = Common.LogDB.DBDataAdapterOle;
            // No match means a new row. It gets the next local ID, and either the server's UUID or
            // a fresh one when the server sent Guid.Empty.
            if (table.Rows.Count == 0)
            {
                row = table.NewRow();
                Replace = false;
                row["ID"] = Common.LogDB.GetNextID("Logbook");
                if (d.ExternalId != Guid.Empty)
                {
                    row["UUID"] = d.ExternalId;
                }
                else
                {
                    row["UUID"] = Guid.NewGuid();
                }
                if (Microsoft.VisualBasic.Information.IsNumeric(d.Number))
                {
                    row["Number"] = d.Number;
                }
                else
                {
                    // A non-numeric remote number falls back to one past the last local dive
                    // number. The checked block throws on int overflow rather than wrapping.
                    row["Number"] = checked(Logbook.Info.LastDive + 1);
                }
            }
            else
            {
                row = table.Rows[0];
                Replace = true;
                // For an existing row, a non-numeric remote number leaves the stored number
                // untouched.
                if (Microsoft.VisualBasic.Information.IsNumeric(d.Number))
                {
                    row["Number"] = d.Number;
                }
            }

            divedate = Format.CombineDateTime(d.DiveDate, d.EntryTime);

            // The date and time are split back into the separate Divedate and Entrytime columns.
            row["Divedate"] = divedate.ToShortDateString();
            row["Entrytime"] = Format.ToEntrytime(divedate);
            row["Country"] = d.Country;
            row["City"] = d.City;
            row["Place"] = d.DiveName;
            row["Divetime"] = d.DiveTime;
            row["Depth"] = d.Depth;
            row["Buddy"] = d.Buddy;

            // Numeric fields that may be unset go through ToDBNullOrDouble, while Divetime and
            // Depth above are written directly.
            row["Tanksize"] = Format.ToDBNullOrDouble(d.TankSize);
            row["PresS"] = Format.ToDBNullOrDouble(d.InitPressure);
            row["PresE"] = Format.ToDBNullOrDouble(d.EndPressure);
            row["Gas"] = d.Gas;
            row["Weather"] = d.Weather;
            row["Airtemp"] = Format.ToDBNullOrDouble(d.Airtemp);
            row["Watertemp"] = Format.ToDBNullOrDouble(d.WaterTemp);
            row["Weight"] = Format.ToDBNullOrDouble(d.Weight);
            row["Deco"] = Format.ToBoolean(d.Deco);
            row["Decostops"] = d.DecoStops;
            row["Divesuit"] = d.DiveSuit;
            row["Computer"] = d.Computer;
            row["ProfileInt"] = d.ProfileInt;
            row["Profile"] = d.Profile;
            row["Profile2"] = d.Profile2;
            row["Profile3"] = d.Profile3;
            row["Profile4"] = d.Profile4;
            row["Profile5"] = d.Profile5;
            row["Rating"] = d.Rate;
            row["Divemaster"] = d.Divemaster;
            row["Comments"] = d.Comments;

            // Latitude and longitude must be handled specially
            if (d.Latitude != 0 && d.Longitude != 0)
            {
                Import.ImportBase.ParseLatLon(ref row, d.Latitude.ToString(), d.Longitude.ToString());
            }
            switch (d.DiveAccess)
            {
                case "Boat": row["Entry"] = Logbook.eEntryType.Boat; break;
                case "Shore": row["Entry"] = Logbook.eEntryType.Shore; break;
                default: row["Entry"] = Logbook.eEntryType.Unknown; break;
            }
            // Visibility has no default branch. An unrecognised value keeps the existing row's
            // visibility, or leaves a new row's value unset.
            switch (d.Visibility)
            {
                case "Good": row["Visibility"] = Logbook.eVisibility.Good; break;
                case "Average": row["Visibility"] = Logbook.eVisibility.Average; break;
                case "Bad": row["Visibility"] = Logbook.eVisibility.Bad; break;
            }
            switch (d.Water)
            {
                case "Salt": row["Water"] = Logbook.eWaterType.Salt; break;
                case "Fresh": row["Water"] = Logbook.eWaterType.Fresh; break;
                default: row["Water"] = Logbook.eWaterType.Unknown; break;
            }

            // The row's Updated stamp is set to the current UTC time on every insert or update.
            row["Updated"] = DateTime.UtcNow;
            if (!Replace)
            {
                // Only a new row has to be attached to the table. An existing row is already
                // tracked by the DataSet, and UpdateData then writes either case back through the
                // adapter.
                table.Rows.Add(row);
            }
            Common.LogDB.UpdateData(data, "Logbook", adapter);
        }

        /// <summary>
        /// Returns the Base64 form of HMAC-SHA256(Message) keyed by Secret, which is always 44
        /// characters for the 32-byte hash. Both strings are ASCII-encoded, so any non-ASCII
        /// character becomes '?' before hashing. A null secret is treated as an empty key.
        /// </summary>
        private string CreateToken(string Message, string Secret)
        {
            string signature;
            Secret = Secret != null ? Secret : "";
            System.Text.ASCIIEncoding encoding = new System.Text.ASCIIEncoding();
            byte[] keyByte = encoding.GetBytes(Secret);
            byte[] messageBytes = encoding.GetBytes(Message);
            using (System.Security.Cryptography.HMACSHA256 hmacsha256 = new System.Security.Cryptography.HMACSHA256(keyByte))
            {
                byte[] hashmessage = hmacsha256.ComputeHash(messageBytes);
                signature = Convert.ToBase64String(hashmessage);
            }
            return signature;
        }
        #endregion

        #region BWorker
        /// <summary>
        /// Runs on the worker thread. A non-empty e.Result marks failure for RunWorkerCompleted,
        /// and leaving it unset marks success.
        /// </summary>
        private void BWorker_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            string Apifunction;
            string response = "";
            JSCResult res;
            JSCUser user;
            JSCDive[] divelist;
            JSCDive dive;
            List<JSCDive> divesave = new List<JSCDive>();
            int CurrentDive;
            List<Guid> IDs;
            List<int> IDs2;
            JSCResult[] results;

            // Login
            if (UserID == -1)
            {
                try
                {
                    BWorker.ReportProgress(0, "Loggin in...");
                    Apifunction = string.Format("/api/account/login/{0}/{1}", m_Username, m_Password);
                    GetCredentials("GET", Apifunction);

                    // The first character of each response is dropped before JSON parsing. This
                    // Substring(1) pattern is repeated for every response below.
                    response = WebC.DownloadString(m_APIUrl + Apifunction).Substring(1);
                    res = Newtonsoft.Json.JsonConvert.DeserializeObject<JSCResult>(response);
                    if (res.Success)
                    {
                        // Entity holds a second JSON document, so the user record is parsed from
                        // it in a separate step.
                        user = Newtonsoft.Json.JsonConvert.DeserializeObject<JSCUser>(res.Entity);
                        UserID = user.Id;
                        m_ProfileUrl = "http://www.scubacrowd.com/user/dashboard/" + UserID.ToString();
                        // The profile URL is saved to settings, so the constructor of the next
                        // instance starts from it.
                        Settings.SaveString("Sync", "ScubacrowdUserUrl", m_ProfileUrl);
                    }
                    else
                    {
                        // A rejected login returns before the switch, so no command runs and its
                        // error text becomes the worker result.
                        UserID = -1;
                        e.Result = res.Message;
                        return;
                    }
                }
                catch (Exception ex)
                {
                    UserID = -1;
                    e.Result = ex.Message;
                    return;
                }
            }

            // Commands
            switch (Command)
            {
                case "DownloadList":
                    try
                    {
                        BWorker.ReportProgress(0, "Download Dive List");
                        Apifunction = "/api/divespot/getuserdivespotsinfo/" + UserID.ToString();
                        GetCredentials("GET", Apifunction);

                        response = WebC.DownloadString(m_APIUrl + Apifunction).Substring(1);
                        // When SaveJSON is set, the raw response is written to a fixed file,
                        // replacing the previous one.
                        if (m_SaveJSON)
                        {
                            System.IO.File.WriteAllText(Common.AppDataPath + "ScubacrowdList.txt", response);
                        }

                        divelist = Newtonsoft.Json.JsonConvert.DeserializeObject<JSCDive[]>(response);
                        // ParseDiveList replaces the inherited dive list, which
                        // EventDiveListComplete then reports.
                        ParseDiveList(divelist);
                    }
                    catch (Exception ex)
                    {
                        e.Result = ex.Message;
                        System.IO.File.WriteAllText(m_ErrorLog, Command + ": " + ex.Message + "\r\n" + response);
                    }
                    break;

                case "DownloadDives":
                    try
                    {
                        BWorker.ReportProgress(0, Common.lngDLL.LoadText(12039));
                        // Each dive is fetched and stored before the next one. An exception ends
                        // the loop, but dives already written to the database stay there.
                        IDs = (List<Guid>)e.Argument;
                        CurrentDive = 0;
                        foreach (Guid Id in IDs)
                        {
                            Apifunction = string.Format("/api/divespot/getuserdivespotbyid/{0}/{1}", UserID, Id.ToString());
                            GetCredentials("GET", Apifunction);

                            response = WebC.DownloadString(m_APIUrl + Apifunction).Substring(1);
                            if (m_SaveJSON)
                            {
                                System.IO.File.WriteAllText(Common.AppDataPath + "ScubacrowdDownload.txt", response);
                            }

                            dive = Newtonsoft.Json.JsonConvert.DeserializeObject<JSCDive>(response);
                            ParseDive(dive);

                            CurrentDive = CurrentDive + 1;
                            // Progress is rounded with Math.Round's default to-even rule. For
                            // example, 1 of 8 gives 12.5, which rounds to 12, and 3 of 8 gives
                            // 37.5, which rounds to 38.
                            BWorker.ReportProgress((int)Math.Round((double)CurrentDive / IDs.Count * 100), "Download Dives");
                        }
                    }
                    catch (Exception ex)
                    {
                        e.Result = ex.Message;
                        System.IO.File.WriteAllText(m_ErrorLog, Command + ": " + ex.Message + "\r\n" + response);
                    }
                    // The 100% report is sent after the try block, so it is sent even when the
                    // download failed.
                    BWorker.ReportProgress(100, "Download Complete!");
                    break;

                case "UploadDives":
                    try
                    {
                        BWorker.ReportProgress(0, Common.lngDLL.LoadText(12037));
                        IDs2 = (List<int>)e.Argument;
                        Apifunction = "/api/divespot/adddivespots";
                        CurrentDive = 0;
                        foreach (int Id in IDs2)
                        {
                            // The headers are re-signed on each pass, just before that pass's POST
                            // is sent.
                            GetCredentials("POST", Apifunction);
                            divesave.Clear();
                            // Each dive is posted alone as a one-element array, and the reply is
                            // read as an array whose first result belongs to that dive.
                            divesave.Add(GetDiveJSON(Id));
                            response = Newtonsoft.Json.JsonConvert.SerializeObject(divesave);
                            if (m_SaveJSON)
                            {
                                System.IO.File.WriteAllText(Common.AppDataPath + "ScubacrowdUpload.txt", response);
                            }

                            response = WebC.UploadString(m_APIUrl + Apifunction, "POST", response).Substring(1);
                            results = Newtonsoft.Json.JsonConvert.DeserializeObject<JSCResult[]>(response);
                            // A rejected dive does not stop the loop. e.Result keeps the last
                            // failure message, and the error log is overwritten each time.
                            if (!results[0].Success)
                            {
                                e.Result = results[0].Message;
                                System.IO.File.WriteAllText(m_ErrorLog, Command + ": " + response);
                            }

                            CurrentDive = CurrentDive + 1;
                            BWorker.ReportProgress((int)Math.Round((double)CurrentDive / IDs2.Count * 100), Common.lngDLL.LoadText(12037));
                        }
                    }
                    catch (Exception ex)
                    {
                        e.Result = ex.Message;
                        System.IO.File.WriteAllText(m_ErrorLog, Command + ": " + ex.Message + "\r\n" + response);
                    }
                    BWorker.ReportProgress(100, Common.lngDLL.LoadText(12038));
                    break;
            }
        }
        /// <summary>
        /// The last argument is true only for the list-download status text. All other progress
        /// reports pass false.
        /// </summary>
        private void BWorker_ProgressChanged(object sender, System.ComponentModel.ProgressChangedEventArgs e)
        {
            if (e.UserState.ToString() == "Download Dive List")
            {
                EventProgressChanged(e.ProgressPercentage, e.UserState.ToString(), true);
            }
            else
            {
                EventProgressChanged(e.ProgressPercentage, e.UserState.ToString(), false);
            }
        }

        /// <summary>
        /// An empty result means success. A list download raises the profile and dive-list events,
        /// while both dive transfers raise only the transfer event.
        /// </summary>
        private void BWorker_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            if (Format.ToNormalString(e.Result) == "")
            {
                if (Command == "DownloadList")
                {
                    EventProfileComplete();
                    EventDiveListComplete(Command);
                }
                else
                {
                    EventTransferComplete();
                }
            }
            else
            {
                // This means an error occurred
                EventErrorOccurred(e.Result.ToString());
            }
        }

        /// <summary>
        /// All completion handling goes through RunWorkerCompleted, so this base-class hook has no
        /// body.
        /// </summary>
        protected override void AsyncComplete(string Result)
        {
            // Not used
        }

        #endregion

        #region JSON Structures
        /// <summary>
        /// Wire format of a dive as serialized and parsed by Json.NET. Its field names are matched
        /// to the JSON property names.
        /// </summary>
        private class JSCDive
        {
            public int Id;
            public int UserId;
            public Guid ExternalId;
            public string Number;
            public DateTime DiveDate;
            public string EntryTime;
            public string Country;
            public string City;
            public string DiveName;
            public double Latitude;
            public double Longitude;
            public double DiveTime;
            public double Depth;
            public double DepthAVG;
            public string Buddy;
            public string DiveType;
            public string Water;
            public string DiveAccess;
            public double TankSize;
            public double InitPressure;
            public double EndPressure;
            public string Gas;
            public string Weather;
            public string WaterCurrent;
            public string SurfaceCurrent;
            public string Visibility;
            public double Airtemp;
            public double WaterTemp;
            public double Weight;
            /// <summary>
            /// Nullable, so a missing deco flag in the JSON stays null instead of defaulting to
            /// false.
            /// </summary>
            public bool? Deco;
            public string DecoStops;
            public string DiveSuit;
            public string Computer;
            public int ProfileInt;
            public string Profile;
            public string Profile2;
            public string Profile3;
            public string Profile4;
            public string Profile5;
            public int Rate;
            public string Divemaster;
            public string Comments;
        }

        /// <summary>
        /// Result envelope returned by the API. Entity carries a nested JSON string and is parsed
        /// again by the caller.
        /// </summary>
        private class JSCResult
        {
            public bool Success;
            public string Message;
            public string Entity;
        }
        /// <summary>
        /// User record read from the login result's Entity. DoWork reads its Id.
        /// </summary>
        private class JSCUser
        {
            public int Id;
            public string Name;
            public string Email;
            public string UserName;
            public string LastName;
            public string CityName;
            public string StateName;
            public string CountryName;
        }

        #endregion
    }
}
