/*
 * Sends a two-step transaction request over a TLS connection that presents a client certificate,
 * and keeps finished connections in a process-wide pool for reuse. Callers fill a request bundle
 * through setValue, name the hosts and port, then call execute, which runs doExecute on a worker
 * thread under a time limit. doExecute sends the request and reads back a response holding a
 * transaction reference, then sends that response back and reads the final result, which getValue
 * reads from. If the second step fails with an IOException after a reference was issued, the
 * request becomes a STATUS query, tried up to three times. Timeouts, the key storage flag, the
 * pool and the debug switch are static and shared by all instances.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Authentication;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Threading;

using log4net;

namespace webpay.client
{
    /// <summary>
    /// Each instance holds one request bundle and the latest response, while the pool, timeouts and
    /// debug switch are shared by every instance. sslStream, results and bundle are unguarded
    /// instance fields that each call of execute reads and replaces.
    /// </summary>
    public class Webpay
    {
        private static readonly ILog logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>Package in which current class resides.</summary>
        private const System.String THIS = "webpay.client.Webpay";

        // Constants
        private const System.String CONNECTION_TIMED_OUT = "Connection timed out";
        private const System.String CONNECT_TIMEOUT_AFTER = "Connection timed out after ";
        private const System.String SERVER_ADDRESS_ERROR = "Server Address not specified";
        private const System.String CONNECT_TIMEOUT_AFTER_MS = "ms";
        private const System.String CONNECT_SUCCESS = "Connection Successful";

        private const System.String TRANSACTIONTYPE = "TRANSACTIONTYPE";
        private const System.String STATUS = "STATUS";
        private const System.String VERSION_LABEL = "VERSION";
        private const System.String CLIENTTYPE_LABEL = "CLIENTTYPE";
        private const System.String VERSION_SYSTEM_ENV_VER_LABEL = "SYSTEM_ENV_VERSION";

        /// <summary>
        /// Major.minor.build of the running runtime, for example "4.0.30319", sent with every
        /// request under SYSTEM_ENV_VERSION.
        /// </summary>
        private static string VERSION_SYSTEM_ENV_VER = System.Environment.Version.ToString(3);

        private const System.String VERSION = "v3.0";
        private const System.String CLIENTTYPE = "Webpay.NET";

        /// <summary>
        /// initTransaction sets KEEPALIVE to TRUE on every request; whether the connection is then
        /// pooled depends on the server's SERVERKEEPALIVE reply, not on this flag.
        /// </summary>
        private const System.String KEEPALIVE = "KEEPALIVE";
        private const System.String TRUE = "TRUE";

        /// <summary>
        /// Operation codes for manageConnection: GET takes a pooled stream if one exists, RETURN
        /// hands the current stream back to the pool or closes it.
        /// </summary>
        private const System.Int32 GET_CONNECTION = 0;
        private const System.Int32 RETURN_CONNECTION = 1;

        /// <summary>
        /// Read and write timeouts for each SSL stream, in milliseconds; a configured value outside
        /// 1000..30000 falls back to 15000.
        /// </summary>
        private const int SSL_TIMEOUT_READ_DEFAULT = 15000;
        private const int SSL_TIMEOUT_READ_MIN = 1000;
        private const int SSL_TIMEOUT_READ_MAX = 30000;

        private const int SSL_TIMEOUT_WRITE_DEFAULT = 15000;
        private const int SSL_TIMEOUT_WRITE_MIN = 1000;
        private const int SSL_TIMEOUT_WRITE_MAX = 30000;

        /// <summary>
        /// Limit on a whole execute call, covering both exchanges and any status retries;
        /// configured values outside 30000..60000 give 45000.
        /// </summary>
        private const int EXECUTE_METHOD_TIMEOUT_DEFAULT = 45000;
        private const int EXECUTE_METHOD_TIMEOUT_MIN = 30000;
        private const int EXECUTE_METHOD_TIMEOUT_MAX = 60000;

        private const AvailableFlags X509_KEY_STORAGE_FLAG_DEFAULT = AvailableFlags.None;
        /// <summary>
        /// Names mirror X509KeyStorageFlags members so a config string can be matched by enum name;
        /// None is extra and means the certificate is loaded without any storage flag.
        /// </summary>
        private enum AvailableFlags
        {
            None,
            DefaultKeySet,
            UserKeySet,
            MachineKeySet
        };

        /// <summary>
        /// Process-wide switch, set only through setValue("DEBUG", ...); DebugMessage writes
        /// nothing while it is false.
        /// </summary>
        private static System.Boolean debuggingOn = false;
        private static System.Collections.Hashtable securityOptionsCache = System.Collections.Hashtable.Synchronized(new System.Collections.Hashtable());
        private TransactionBundle Bundle
        {
            get
            {
                return this.results;
            }
        }
        /// <summary>
        /// Names in the latest response, or an empty array when no response bundle exists.
        /// </summary>
        public string[] ResponseNames
        {
            get
            {
                if (this.results == null)
                {
                    return new System.String[0];
                }
                return this.results.Names;
            }

        }

        /// <summary>
        /// Cached timeouts where 0 marks "not yet read". getTimeoutSetting only returns values of
        /// at least 1000, so each one is read from config once per process.
        /// </summary>
        private static int sslTimeoutRead = 0;
        private static int sslTimeoutWrite = 0;
        private static int executeMethodTimeout = 0;

        /// <summary>
        /// A separate initialised flag is needed here because None, the enum's zero value, is also
        /// a valid cached setting.
        /// </summary>
        private static AvailableFlags x509KeyStorageFlagValue = AvailableFlags.None;
        private static bool x509KeyStorageFlagInitialised = false;

        /// <summary>
        /// Pool of idle connections: the key is certificatePath + serverPort + servers[0], the
        /// value a synchronized Queue of ManagedConnection holding at most 10 entries, shared by
        /// every instance in the process.
        /// </summary>
        private static System.Collections.Hashtable connectionsHT = System.Collections.Hashtable.Synchronized(new System.Collections.Hashtable());

        //Instance Variables
        private System.String lastTxnRef = "";
        /// <summary>
        /// Stream of the current exchange, set by connect or taken from the pool, and set to null
        /// when it is handed back to the pool.
        /// </summary>
        private System.Net.Security.SslStream sslStream;
        /// <summary>
        /// Set only by connect; a stream taken from the pool comes without its TcpClient, so this
        /// field stays as it was.
        /// </summary>
        private System.Net.Sockets.TcpClient theTcpClient;

        /// <summary>
        /// Request values set by callers and by initTransaction, sent as the first message of each
        /// exchange.
        /// </summary>
        private TransactionBundle bundle = new TransactionBundle();
        /// <summary>
        /// Latest response read from the server. getValue and ResponseNames read it, and
        /// completeTransaction sends it back as the second message; it starts as an empty bundle,
        /// not null.
        /// </summary>
        private TransactionBundle results = new TransactionBundle();

        private string[] servers;
        private System.String clientID;
        private System.String certificatePath;
        private System.String certificatePassword;

        private char[] passphrase;

        /// <summary>
        /// Holds one idle SslStream in a pool queue; manageConnection clears theSslStream when it
        /// takes the stream out, so the finalizer only reaches streams still owned by the pool.
        /// </summary>
        private class ManagedConnection
        {
            public System.Net.Security.SslStream theSslStream
            {
                get
                {
                    return this.mcSslStream;
                }
                set
                {
                    this.mcSslStream = value;
                }
            }
            private System.Net.Security.SslStream mcSslStream;

            public ManagedConnection(System.Net.Security.SslStream _theSslStream)
            {
                this.theSslStream = _theSslStream;
            }

            /// <summary>
            /// Disposes the pooled stream when the wrapper is collected. A wrapper still in the
            /// queue stays reachable, and a dequeued one has handed its stream on, so this only
            /// disposes a stream that was never taken back out of the pool.
            /// </summary>
            ~ManagedConnection()
            {
                if (this.theSslStream != null)
                    this.theSslStream.Dispose();
            }
        }

        //Contructor
        public Webpay(System.String clientID, System.String certificatePath, System.String certificatePassphrase)
        {
            // Any failure from initWebpay, whether ArgumentException or FileNotFoundException,
            // reaches the caller as a plain System.Exception carrying only the message.
            try
            {
                this.initWebpay(clientID, certificatePath, certificatePassphrase);
            }
            catch (System.Exception ex)
            {
                DebugMessage("Exception Initialising Webpay object: " + ex.Message);
                throw new System.Exception(ex.Message);
            }
        }
        /// <summary>
        /// The finalizer closes this instance's stream and socket. A stream that was handed to the
        /// pool is no longer this instance's, so it stays open in the queue.
        /// </summary>
        ~Webpay()
        {
            DebugMessage("In Destructor. Close streams");
            if (this.sslStream != null)
            {
                this.sslStream.Flush();
                this.sslStream.Close();
            }
            if (this.sslStream != null)
            {
                this.sslStream.Dispose();
            }
            if (this.theTcpClient != null)
            {
                DebugMessage("Close tcp connection");
                this.theTcpClient.Close();
            }
        }
        /// <summary>
        /// Checks, in order, a non-empty client ID, that the certificate file exists at call time,
        /// and a non-empty passphrase; the first failure throws before any field is set. connect
        /// loads the file again on every new connection.
        /// </summary>
        private void initWebpay(System.String clientID, System.String certificatePath, System.String certificatePassphrase)
        {
            if ((clientID == null) || (clientID == ""))
            {
                // Invalid ClientID.
                System.String msg = "Invalid clientID: " + clientID;
                DebugMessage(msg);
                
                throw new System.ArgumentException(msg);
            }

            if (!System.IO.File.Exists(certificatePath))
            {
                System.String msg = "Invalid certificate Path: File Not Found at " + certificatePath;
                DebugMessage(msg);

                throw new System.ArgumentException(msg);
            }

            if ((certificatePassphrase == null) || (certificatePassphrase == ""))
            {
                System.String msg = "Invalid certificate passphrase format.";
                DebugMessage(msg);

                throw new System.IO.FileNotFoundException(msg);
            }

            // Assign to variables
            this.clientID = clientID;
            this.certificatePath = certificatePath;
            this.certificatePassword = certificatePassphrase;
            this.passphrase = this.certificatePassword.ToCharArray();

            // First set the version into the TransactionBundleObject
            this.bundle.setValue(VERSION_LABEL, VERSION);
            // These three entries stay in bundle for the life of the instance and go out with
            // every request, status queries included.
            this.bundle.setValue(CLIENTTYPE_LABEL, CLIENTTYPE);
            this.bundle.setValue(VERSION_SYSTEM_ENV_VER_LABEL, VERSION_SYSTEM_ENV_VER);
        }
        /// <summary>
        /// Opens a new TLS connection by trying each host in servers in order, with one attempt per
        /// address its name resolves to. The first attempt whose handshake completes leaves
        /// sslStream and theTcpClient set and returns. Each failure, a wrong certificate password
        /// included, is logged and the next attempt is made; when all fail, a ConnectException
        /// carries the last failure's message.
        /// </summary>
        private void connect()
        {
            System.Net.IPAddress[] iNets = null;
            System.Exception lastException = null;

            if ((this.servers == null) || (this.servers.Length < 1))
            {
                throw new System.ArgumentException(SERVER_ADDRESS_ERROR);
            }
            // serverPort stays 0 until setPort succeeds, so this rejects a client whose port was
            // never set or did not parse.
            if (this.serverPort < 1)
            {
                throw new System.ArgumentException("Invalid Server Port Set");
            }

            for (int i = 0; i < this.servers.Length; i++)
            {
                DebugMessage("Trying connection " + this.servers[i] + ":" + this.serverPort);

                // A lookup failure here is outside the per-address try, so it leaves connect at
                // once instead of moving on to the next host.
                iNets = System.Net.Dns.GetHostEntry(this.servers[i]).AddressList;
                for (int j = 0; j < iNets.Length; j++)
                {
                    try
                    {
                        DebugMessage("Inets: " +iNets[j]);
                        try
                        {
                            // A host resolving to two addresses gets up to two attempts here
                            // before the next host is tried.
                            this.theTcpClient = new System.Net.Sockets.TcpClient(this.servers[i], this.serverPort);

                            DebugMessage("Connection to: " + this.servers[i] + ":" + this.serverPort);
                            //Create and Open SSL Stream returning false means cancel
                            this.sslStream = new System.Net.Security.SslStream(this.theTcpClient.GetStream(), false, this.OnCertificateValidation);
                            // Each blocking read or write on this stream is bounded by these
                            // cached values, read from config on first use.
                            this.sslStream.ReadTimeout = this.getSslTimeoutRead();
                            this.sslStream.WriteTimeout = this.getSslTimeoutWrite();

                            DebugMessage("SSL Stream Timeouts. Read [" + this.sslStream.ReadTimeout + "]; Write [" + this.sslStream.WriteTimeout + "];");

                            X509Certificate cert;
                            // The certificate is loaded from the file for every new connection; a
                            // stream reused from the pool skips this.
                            AvailableFlags thisFlag = this.getX509StorageFlag();

                            // None uses the two-argument constructor with no storage flag; any
                            // other setting is mapped to the matching X509KeyStorageFlags value.
                            if (thisFlag == AvailableFlags.None)
                            {
                                cert = new X509Certificate(this.certificatePath, this.certificatePassword);
                                DebugMessage("Certificate loaded (a)");

                            }
                            else
                            {
                                X509KeyStorageFlags writeFlag = this.getX509KeyStorageFlagType(thisFlag);
                                cert = new X509Certificate(this.certificatePath, this.certificatePassword, writeFlag);

                                DebugMessage("Certificate loaded with " + writeFlag);
                            }

                            X509CertificateCollection clientCertificates = new X509CertificateCollection();
                            clientCertificates.Add(cert);

                            DebugMessage("Begin Authentication");
                            // The host name is the target for server name matching, only TLS 1.2
                            // is offered and revocation is not checked. A rejected server
                            // certificate or failed handshake throws AuthenticationException here.
                            this.sslStream.AuthenticateAsClient(this.servers[i], clientCertificates, System.Security.Authentication.SslProtocols.Tls12, false);
                            DebugMessage("Finished Authentication");

                            if (this.sslStream.IsAuthenticated)
                            {
                                this.showSslInfo(this.servers[i], this.sslStream);
                            }
                            else
                            {
                                DebugMessage("Not Authenticated.");
                            }

                        }
                        catch (CryptographicException cx_ex)
                        {
                            System.String newMessage = cx_ex.Message;
                            // Tidy up the message if it is due to an incorrect password the return message is awful.
                            if (cx_ex.Message.StartsWith("The specified network password is not correct."))
                            {
                                newMessage = "The specified certificate password is not correct.";
                            }
                            DebugMessage("CryptographicException: " + newMessage);
                            if (cx_ex.InnerException != null)
                            {
                                DebugMessage("Inner exception: " + cx_ex.InnerException.Message);
                            }
                            
                            throw new CryptographicException(newMessage);
                        }
                        catch (AuthenticationException ex)
                        {
                            DebugMessage("AuthenticationException: " + ex.Message);
                            if (ex.InnerException != null)
                            {
                                DebugMessage("Inner exception: " + ex.InnerException.Message);
                            }
                            throw ex;
                        }
                        catch (SocketException socket_ex)
                        {
                            DebugMessage("Socket Exception: " + socket_ex.Message);
                            throw socket_ex;
                        }
                        catch (System.IO.IOException ioe)
                        {
                            DebugMessage("IOException: " + ioe.Message);
                            throw ioe;
                        }
                    }
                    catch (System.Exception ee)
                    {
                        // Connection Exception - Try the next address
                        DebugMessage("Unable to connect: ");
                        DebugMessage(ee.ToString());
                        DebugMessage(ee.Source);
                        DebugMessage(ee.Message);

                        // Every exception from the attempt lands here, including those rethrown
                        // just above, so none of them stops the loop; only the last one is kept
                        // for the final message.
                        lastException = ee;
                        continue;
                    }
                    // Reached only when the attempt above did not throw.
                    return;                	
                }
            }

            // lastException is null only when no address was tried at all, and the
            // ConnectException then has no message of its own.
            if (lastException != null)
            {
                throw new ConnectException(lastException.Message);
            }
            else
            {
                throw new ConnectException();
            }
        }

        /// <summary>
        /// Reads an X509 storage flag name from appSettings and maps it onto AvailableFlags. A
        /// missing or empty value takes the default. Matching is by exact, case-sensitive enum
        /// name, so "MachineKeySet" gives MachineKeySet while "machinekeyset" or unknown text falls
        /// back to defaultValue.
        /// </summary>
        private AvailableFlags getStorageFlagSetting(System.String propertyName, AvailableFlags defaultValue)
        {
            System.String flagValue = "";
            AvailableFlags returnFlag;

            try
            {
                // A failure reading the configuration is only logged; flagValue then stays empty
                // and takes the default below.
                flagValue = System.Configuration.ConfigurationManager.AppSettings[propertyName];
            }
            catch (System.Exception exx)
            {
                DebugMessage("Exception reading x509KeyStorageFlag config value. " + propertyName + " " + exx.Message);
            }

            if ((flagValue == null) || (flagValue.Equals("")))
            {
                // Use Default Setting...
                flagValue = Enum.GetName(typeof(AvailableFlags), defaultValue);
                DebugMessage(propertyName + " config value could not be read. Using default value for X509KeyStorageFlag [" + flagValue + "]");
            }

            // should now have a valid value. Parse the flag and populate variable
            if (flagValue.Equals(Enum.GetName(typeof(AvailableFlags), AvailableFlags.None)))
            {
                returnFlag = AvailableFlags.None;
                DebugMessage("Setting Flag value to: None");
            }
            else if (flagValue.Equals(Enum.GetName(typeof(AvailableFlags), AvailableFlags.DefaultKeySet)))
            {
                returnFlag = AvailableFlags.DefaultKeySet;
                DebugMessage("Setting Flag value to: DefaultKeySet");
            }
            else if (flagValue.Equals(Enum.GetName(typeof(AvailableFlags), AvailableFlags.MachineKeySet)))
            {
                returnFlag = AvailableFlags.MachineKeySet;
                DebugMessage("Setting Flag value to: MachineKeySet");
            }
            else if (flagValue.Equals(Enum.GetName(typeof(AvailableFlags), AvailableFlags.UserKeySet)))
            {
                returnFlag = AvailableFlags.UserKeySet;
                DebugMessage("Setting Flag value to: UserKeySet");
            }
            else
            {
                DebugMessage("Config value used for " + propertyName + " [" + flagValue + "] is invalid. Using default value " + defaultValue);
                returnFlag = defaultValue;
            }

            DebugMessage("X509StorageFlag value " + propertyName + " set to [" + returnFlag + "];");
            return returnFlag;
        }
        /// <summary>
        /// Reads an integer from appSettings and keeps it only within minValue..maxValue inclusive.
        /// A missing key gives Convert.ToInt32 a null string and so 0, and text that does not parse
        /// leaves -1; both are below every minimum used here and take the default. With 1000..30000
        /// and default 15000, "20000" gives 20000 and "50000" gives 15000.
        /// </summary>
        private System.Int32 getTimeoutSetting(System.String propertyName, System.Int32 defaultValue, System.Int32 minValue, System.Int32 maxValue)
        {
            System.Int32 timeoutValue = -1;

            try
            {
                timeoutValue = System.Convert.ToInt32(System.Configuration.ConfigurationManager.AppSettings[propertyName]);
            }
            catch (System.Exception exx)
            {
                DebugMessage("Exception reading timeout config value. " + propertyName + " " + exx.Message);
            }

            if ((timeoutValue < minValue) || (timeoutValue > maxValue))
            {
                timeoutValue = defaultValue;
                DebugMessage("timeout value unable to set via config " + propertyName + ". Value must be between [" + minValue + "] and [" + maxValue + "]. Default setting will be used.");
            }
            DebugMessage("Timeout value " + propertyName + " set to [" + timeoutValue + "];");

            return timeoutValue;
        }
        /// <summary>
        /// Reads webpay.dll.sslTimeoutWrite once and caches it for all instances; since the cached
        /// value is never 0 again, later config changes are not picked up.
        /// </summary>
        private System.Int32 getSslTimeoutWrite()
        {
            if (Webpay.sslTimeoutWrite <= 0)
            {
                Webpay.sslTimeoutWrite = this.getTimeoutSetting(
                    "webpay.dll.sslTimeoutWrite",
                    SSL_TIMEOUT_WRITE_DEFAULT,
                    SSL_TIMEOUT_WRITE_MIN,
                    SSL_TIMEOUT_WRITE_MAX);
            }
            return Webpay.sslTimeoutWrite;
        }
        /// <summary>
        /// Same caching as the write timeout, for webpay.dll.sslTimeoutRead.
        /// </summary>
        private System.Int32 getSslTimeoutRead()
        {
            if (Webpay.sslTimeoutRead <= 0)
            {
                Webpay.sslTimeoutRead = this.getTimeoutSetting(
                    "webpay.dll.sslTimeoutRead", 
                    SSL_TIMEOUT_READ_DEFAULT, 
                    SSL_TIMEOUT_READ_MIN, 
                    SSL_TIMEOUT_READ_MAX);
            }
            return Webpay.sslTimeoutRead;
        }
        /// <summary>
        /// Same caching, bounded to 30000..60000, so a configured 20000 gives the default 45000.
        /// </summary>
        private System.Int32 getExecuteMethodTimeout()
        {
            if (Webpay.executeMethodTimeout <= 0)
            {
                Webpay.executeMethodTimeout = getTimeoutSetting(
                    "webpay.dll.executeMethodTimeout",
                    EXECUTE_METHOD_TIMEOUT_DEFAULT,
                    EXECUTE_METHOD_TIMEOUT_MIN,
                    EXECUTE_METHOD_TIMEOUT_MAX);
            }
            return Webpay.executeMethodTimeout;
        }
        /// <summary>
        /// Reads webpay.dll.X509KeyStorageFlag the first time any instance connects and keeps the
        /// result for the process.
        /// </summary>
        private AvailableFlags getX509StorageFlag()
        {
            if (!Webpay.x509KeyStorageFlagInitialised)
            {
                Webpay.x509KeyStorageFlagValue = this.getStorageFlagSetting(
                    "webpay.dll.X509KeyStorageFlag", 
                     AvailableFlags.None);
                Webpay.x509KeyStorageFlagInitialised = true;
            }

            return Webpay.x509KeyStorageFlagValue;
        }
        /// <summary>
        /// Maps a non-None setting onto the framework flag of the same name; connect never calls it
        /// with None, which would map to DefaultKeySet.
        /// </summary>
        private X509KeyStorageFlags getX509KeyStorageFlagType(AvailableFlags theFlag)
        {
            X509KeyStorageFlags returnFlag;
            if (theFlag == AvailableFlags.DefaultKeySet)
            {
                returnFlag = X509KeyStorageFlags.DefaultKeySet;
            }
            else if (theFlag == AvailableFlags.MachineKeySet)
            {
                returnFlag = X509KeyStorageFlags.MachineKeySet;
            }
            else if (theFlag == AvailableFlags.UserKeySet)
            {
                returnFlag = X509KeyStorageFlags.UserKeySet;
            }
            else
            {
                returnFlag = X509KeyStorageFlags.DefaultKeySet;
            }

            return returnFlag;
        }

        /// <summary>
        /// Runs the whole exchange under the execute timeout. Exceptions from doExecute pass
        /// through unchanged; only a timeout is handled here, and the TimeoutException is rethrown
        /// after the stream is closed and the reference state logged.
        /// </summary>
        public virtual void execute()
        {
            try
            {
                CallWithTimeout(this.doExecute, this.getExecuteMethodTimeout());
            }
            catch (TimeoutException tex)
            {
                DebugMessage("The execute method has timed out. [" + tex.Message + "]");
                // The aborted worker leaves its connection mid-exchange, so it is closed here.
                if (this.sslStream != null)
                {
                    this.sslStream.Close();
                }
                // results is only replaced once a whole response has been read, so a reference
                // issued by the first step is still visible here even if the worker was stopped
                // during the second.
                if (this.getValue("TXNREFERENCE") != null)
                {
                    DebugMessage("TxnRef set in bundle [" + this.bundle.getValue("TXNREFERENCE") + "]. A status transaction should be performed.");
                }
                else
                {
                    DebugMessage("No TxnRef was created for this transaction so it can safely be repeated.");
                }
                throw;
            }

        }

        /// <summary>
        /// Performs the first exchange, then either stops for a STATUS request or performs the
        /// second exchange and returns the connection to the pool. An IOException in the second
        /// exchange leads to up to three STATUS attempts when a reference exists; other exception
        /// types propagate directly.
        /// </summary>
        private void doExecute()
        {
            System.IO.IOException ioe = null;
            System.Boolean statusCheck = false;

            // First add the keepalive flag to the bundle.
            if (this.initTransaction() == null)
            {
                // initTransaction returns null when the first reply carries an Error; that reply
                // is already in results, so getValue can read the error after this exception.
                throw new System.IO.IOException("Unable to retrieve the Transaction reference");
            }

            // TRANSACTIONTYPE must have been set with setValue before execute, since its value is
            // upper-cased here. A STATUS request needs only the first exchange, whose reply is
            // already in results.
            if (STATUS.Equals(this.bundle.getValue(TRANSACTIONTYPE).ToUpper()))
            {
                return;
            }
            else
            {
                // Added try/catch so that results obj is still populated as setValue alters it!!!
                try
                {
                    // completeTransaction sends back the bundle the first exchange returned and
                    // replaces results with the final reply; the connection is pooled or closed
                    // only after that succeeds.
                    this.completeTransaction();
                    this.manageConnection(RETURN_CONNECTION);
                    return;
                }
                catch (System.IO.IOException ex)
                {
                    DebugMessage("Complete Transaction Exception: " + ex.Message);
                    statusCheck = false;
                    ioe = ex;
                }

                // Now Check Status of transaction. - Occurs only if there WAS an exception.
                if (this.getValue("TXNREFERENCE") == null)
                {
                    // Without a reference there is nothing to query, so the second exchange's own
                    // IOException is rethrown.
                    throw ioe;
                }

                // Set TransactionType in bundle to 'STATUS'
                this.setValue(TRANSACTIONTYPE, STATUS);

                // Attempt up to 3 time for StatusChecks spaced at 0.5sec intervals
                for (int i = 0; i < 3; i++)
                {
                    // From here the request keeps TRANSACTIONTYPE set to STATUS, so a later
                    // execute on the same instance also sends a status query.
                    DebugMessage("Checking Status for " + this.getValue("TXNREFERENCE"));
                    try
                    {
                        // initTransaction copies the reference from results into the request, so
                        // the STATUS query asks about the same transaction, and its reply replaces
                        // results for callers to read.
                        this.initTransaction();

                        statusCheck = true;
                        // Return the open connection to the connection pool;
                        this.manageConnection(RETURN_CONNECTION);
                        return;
                    }
                    catch (System.IO.IOException stx)
                    {
                        statusCheck = false;
                        ioe = stx;
                    }

                    // If we haven't returned yet - sleep for half a second, then try again.
                    try
                    {
                        // With three failures the loop sleeps three times, about 1.5 seconds in
                        // all, then throws the IOException from the last status attempt, not the
                        // one from the second exchange.
                        System.Threading.Thread.Sleep(500);
                    }
                    catch (System.Exception sle)
                    {
                        DebugMessage("Sleep interupted " + sle.Message);
                    }
                }
                // If After 3 attempts it still isn't seen as OK, hand back the original Error
                if (!statusCheck)
                {
                    throw ioe;
                }
            }
        }

        /// <summary>
        /// Runs the first exchange: marks the request with CLIENTID and KEEPALIVE, carries over any
        /// reference from the previous response, and sends it over a pooled connection if one is
        /// free, else over a new one. Returns the reference from the reply, or null when the reply
        /// has an Error.
        /// </summary>
        private System.String initTransaction(){

            this.bundle.setValue("CLIENTID", this.clientID);
            this.bundle.setValue(KEEPALIVE, TRUE);

            //Check if the results hold a tx reference from a previous attempt
            if (this.getValue("TXNREFERENCE") != null)
            {
                // results holds the previous response here; on a status attempt that is the
                // response that issued the reference, copied so the server can match the query.
                this.bundle.setValue("TXNREFERENCE", this.getValue("TXNREFERENCE"));
                DebugMessage("TxnRef set in bundle [" + this.bundle.getValue("TXNREFERENCE") + "]");
            }

            System.Boolean hasConnections = this.manageConnection(GET_CONNECTION);

            if (!hasConnections)
            {
                return this.disconnectedInitTransaction();
            }
            else
            {
                try
                {
                    return this.connectedInitTransaction();
                }
                catch (System.Exception ex)
                {
                    // Any failure on a pooled stream is treated as a stale connection and the
                    // exchange is redone once on a new connection; a failure there propagates.
                    DebugMessage("Stale Connection Encountered - Retrying... " + ex.Message);
                    return this.disconnectedInitTransaction();
                }
            }
		}
        /// <summary>
        /// Always opens a new connection, replacing sslStream and theTcpClient, before running the
        /// exchange.
        /// </summary>
        private System.String disconnectedInitTransaction()
        {
            this.connect();
            return this.connectedInitTransaction();
        }
        /// <summary>
        /// Sends the whole request bundle and reads one response bundle from the same stream. Both
        /// lastTxnRef and results come from the reply, except that with an Error only results is
        /// updated.
        /// </summary>
        private System.String connectedInitTransaction()
        {
            this.sendData(this.bundle.toEndString());

            TransactionBundle tb = readBundle();

            DebugMessage("initTransaction: Sending Request");

            if (tb.Error != null)
            {
                this.results = tb;
                return null;
            }

            this.lastTxnRef = tb.TxnReference;
            this.results = tb;

            DebugMessage("initTransaction: TXNREFERENCE is: " + this.lastTxnRef);

            return this.lastTxnRef;
        }

        /// <summary>
        /// GET_CONNECTION moves a pooled stream into sslStream and returns true, or returns false
        /// when the queue for this key is empty. RETURN_CONNECTION pools sslStream when the last
        /// response has SERVERKEEPALIVE equal to TRUE and fewer than 10 streams are waiting,
        /// otherwise closes it, and returns true either way.
        /// </summary>
        private System.Boolean manageConnection(System.Int32 operation)
        {
            DebugMessage("In Managed Connection.... trying operation [" + operation + "]");
            object tryHold = null;
            Webpay.ManagedConnection mConnObject = null;
            System.Collections.Queue innerQ;
            System.Boolean serverKeepAliveFlag = false;

            // servers[0] is part of the pool key, so servers must be set before either operation.
            // Certificate "a.pfx", port 3007 and servers "h1;h2" give "a.pfx3007h1"; a stream in
            // that queue may be connected to either host, and clients whose lists start with h1
            // share it.
            if ((this.servers == null) || (this.servers.Length < 1))
            {
                throw new System.ArgumentException(SERVER_ADDRESS_ERROR);
            }

            // Locked so that two first transactions for one key don't both add a queue.
            lock (Webpay.connectionsHT.SyncRoot)
            {
                //get the Queue from the Hashtable
                innerQ = (System.Collections.Queue)Webpay.connectionsHT[this.certificatePath + this.serverPort + this.servers[0]];

                //if there isn't one - create one and place into Hashtable.
                if (innerQ == null)
                {
                    DebugMessage("No Connections... lets initialise the queue");
                    // The limit of 10 idle streams is kept by the RETURN branch below, not by the
                    // queue's initial capacity.
                    innerQ = System.Collections.Queue.Synchronized(new Queue(10));
                    Webpay.connectionsHT.Add(this.certificatePath + this.serverPort + this.servers[0], innerQ);
                }
            }

            //If this is a get, no else required
            if (operation == GET_CONNECTION)
            {
                DebugMessage("Looking for a connection");

                if (innerQ.Count > 0)
                {
                    DebugMessage("Grabbing a connection off the queue");
                    tryHold = innerQ.Dequeue();
                }

                if (tryHold == null)
                {
                    DebugMessage("No Connections Available - Creating New...");
                    return false;
                }

                DebugMessage("Using Re-cycled Connection");

                mConnObject = (Webpay.ManagedConnection)tryHold;
                // The stream is used as is; whether it is still open is only found out when
                // initTransaction writes to it.
                this.sslStream = mConnObject.theSslStream;
                // The dropped wrapper's finalizer must not dispose the stream now in use.
                mConnObject.theSslStream = null;

                return true;
            }

            // If operation == RETURN_CONNECTION
            serverKeepAliveFlag = TRUE.Equals(getValue("SERVERKEEPALIVE"));

            // SERVERKEEPALIVE comes from the latest server response and is compared
            // case-sensitively, so a reply without it, or with "true", makes the stream close
            // here.
            if (innerQ.Count < 10 && serverKeepAliveFlag)
            {
                DebugMessage("Returning Connection to Queue");
                mConnObject = new Webpay.ManagedConnection(this.sslStream);
                innerQ.Enqueue(mConnObject);
                // The pool owns the stream and its socket now, so this instance's finalizer must
                // not close them under the next instance that takes them.
                this.sslStream = null;
                this.theTcpClient = null;
            }
            else
            {
                //close it
                String debugClosingMessage;
                if (serverKeepAliveFlag) {
                    debugClosingMessage = "Queue Full, closing connection";
                } else {
                    debugClosingMessage = "Server Reports Keepalive Not Supported, Closing";
                }

                DebugMessage(debugClosingMessage);
                try
                {
                    DebugMessage("Closing SSL Stream");
                    
                    // Closing the SslStream also closes its network stream, since it was created
                    // with leaveInnerStreamOpen false.
                    if (this.sslStream != null)
                    {
                        this.sslStream.Close();
                    }
                }
                catch (Exception sslx)
                {
                    sslStream = null;
                    DebugMessage("Exception closing stream " + sslx);
                }
            }

            return true;
        }
        /// <summary>
        /// Second exchange: echoes the first response bundle back as the request and replaces
        /// results only after a whole reply has been read, so a send or read failure leaves the
        /// first response in place.
        /// </summary>
        private void completeTransaction()
        {
            try
            {
                DebugMessage("completeTransaction: starting");
                this.sendData(this.results.toEndString());

                this.results = this.readBundle();

                this.logBasicDetails();

                DebugMessage("completeTransaction: finished");
            }
            catch (System.Exception ex)
            {
                DebugMessage("Exception found during complete transaction e=" + ex.Message);
                throw;
            }
        }
        /// <summary>
        /// Builds one line such as "BasicDetails: TXNREFERENCE=123;RESULT=0;" from those of the
        /// five response fields that are present; does nothing while debugging is off.
        /// </summary>
        private void logBasicDetails()
        {
            if (Webpay.debuggingOn)
            {
                StringBuilder b = new StringBuilder();
                b.Append("BasicDetails: ");
                if (results != null){
                    List<string> paramsToInclude = new List<string>();

                    paramsToInclude.Add("TXNREFERENCE");
                    paramsToInclude.Add("RESULT");
                    paramsToInclude.Add("RESPONSECODE");
                    paramsToInclude.Add("RESPONSETEXT");
                    paramsToInclude.Add("ERROR");

                    for (int i = 0; i < paramsToInclude.Count; i++)
                    {
                        String value = results.getValue(paramsToInclude[i]);
                        if (value != null)
                        {
                            b.Append(paramsToInclude[i]);
                            b.Append("=");
                            b.Append(value);
                            b.Append(";");
                        }
                    }
                }
                DebugMessage(b.ToString());
	        }
        }

        /// <summary>
        /// Reading is delegated to TransactionBundle using whichever stream is current, pooled or
        /// new.
        /// </summary>
        private TransactionBundle readBundle()
        {
            return TransactionBundle.getTransactionBundle(this.sslStream);
        }
        /// <summary>
        /// Reports the latest response, not the request.
        /// </summary>
        public override System.String ToString()
        {
            return this.results.toLogString();
        }

        /// <summary>
        /// Encodes the text as UTF-8 and flushes after writing; exceptions are logged and rethrown
        /// with their original stack.
        /// </summary>
        private void sendData(System.String data)
        {
            try
            {
                DebugMessage("Sending data.");
                System.Byte[] byteData = Encoding.UTF8.GetBytes(data);
                this.sslStream.Write(byteData, 0, byteData.Length);
                this.sslStream.Flush();
            }
            catch (System.Exception ex)
            {
                DebugMessage("Exception e =" + ex.Message);
                throw;
            }
        }
        /// <summary>
        /// Writes to the request bundle, except the name DEBUG, which sets the static switch for
        /// every instance: exactly "TRUE" or "ON" turn it on, anything else turns it off. A value
        /// set here is not returned by getValue, which reads the response.
        /// </summary>
        public virtual void setValue(System.String name, System.String val)
        {
            if (name.Equals("DEBUG"))
            {
                Webpay.debuggingOn = val.Equals(TRUE) || val.Equals("ON");
            }
            else
            {
                this.bundle.setValue(name, val);
            }
        }
        /// <summary>
        /// Reads from the latest response, not from the values given to setValue.
        /// </summary>
        public virtual System.String getValue(System.String name)
        {
            if (this.results == null)
                return null;
            else
                return this.results.getValue(name);
        }
        /// <summary>
        /// Only FormatException is caught: on bad text the old port stays, 0 if never set, which
        /// connect later rejects. Null or out-of-range text propagates its own exception from
        /// Int32.Parse.
        /// </summary>
        public virtual void setPort(System.String port)
        {
            try
            {
                this.serverPort = System.Int32.Parse(port);
            }
            catch (System.FormatException nfe)
            {
                System.String msg = "Invalid Value for Port [" + port + "] " + nfe.Message;
                DebugMessage(msg);
            }
        }
        public virtual void setPort(System.Int32 port)
        {
            this.serverPort = port;
        }
        /// <summary>
        /// Semicolon-separated host list; connect tries the hosts in this order, and the first one
        /// is part of the pool key.
        /// </summary>
        public virtual void setServers(System.String servers)
        {
            this.servers = StringTools.split(servers, ';');
        }
        /// <summary>
        /// Writes through log4net at Debug level only while the static switch is on, so both the
        /// switch and the logger configuration must allow it.
        /// </summary>
        private void DebugMessage(System.String message)
        {
            if (Webpay.debuggingOn)
            {
                logger.Debug(message);
            }
        }

        /// <summary>
        /// 0 until setPort succeeds.
        /// </summary>
        private System.Int32 serverPort;

        /// <summary>
        /// Debug-only report of the negotiated TLS session, made after each completed handshake in
        /// connect.
        /// </summary>
        private void showSslInfo(System.String serverName, System.Net.Security.SslStream sslStream)
        {
            DebugMessage("SSL Connect Report for :     " + serverName);
            DebugMessage("Is Authenticated:            " + sslStream.IsAuthenticated.ToString());
            DebugMessage("Is Encrypted:                " + sslStream.IsEncrypted.ToString());
            DebugMessage("Is Signed:                   " + sslStream.IsSigned.ToString());
            DebugMessage("Is Mutually Authenticated:   " + sslStream.IsMutuallyAuthenticated.ToString());
            DebugMessage("IsServer:                    " + sslStream.IsServer.ToString());
            DebugMessage("Hash Algorithm:              " + sslStream.HashAlgorithm);
            try
            {
                DebugMessage("Hash Strength:               " + sslStream.HashStrength);
            }
            catch (System.ArgumentOutOfRangeException ex)
            {
                // Mono throws here after every handshake; the connection itself is good.
                DebugMessage("Hash Strength:               not reported (" + ex.Message + ")");
            }
            DebugMessage("Cipher Algorithm:            " + sslStream.CipherAlgorithm);
            DebugMessage("Cipher Strength:             " + sslStream.CipherStrength);
            DebugMessage("Key Exchange Algorithm:      " + sslStream.KeyExchangeAlgorithm);
            DebugMessage("Key Exchange Strength:       " + sslStream.KeyExchangeStrength);
            DebugMessage("SSL Protocol:                " + sslStream.SslProtocol);
        }

        /// <summary>
        /// Accepts the server certificate only when the platform reports no SslPolicyErrors.
        /// Returning false makes AuthenticateAsClient throw AuthenticationException, which connect
        /// treats as a failed attempt before moving to the next address.
        /// </summary>
        private System.Boolean OnCertificateValidation(System.Object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            DebugMessage("OnCertificateValidation");

            if (sslPolicyErrors == System.Net.Security.SslPolicyErrors.None)
            {
                return true;
            }
            else
            {
                DebugMessage("Certificate Warning: " + sslPolicyErrors.ToString());
            }

            return false;
        }
        /// <summary>
        /// Runs the action on a thread-pool thread and waits up to the timeout. On success
        /// EndInvoke rethrows any exception the action raised, so errors from doExecute reach
        /// execute unchanged. On timeout a TimeoutException is thrown: a worker that has started
        /// is aborted, and whatever it had done by then, such as a request already written, stays
        /// done; one that has not started yet never runs the action.
        /// </summary>
        private static void CallWithTimeout(Action action, int timeoutMilliseconds)
        {
            Thread threadToKill = null;
            System.Boolean timedOut = false;
            // The worker and the timeout path lock the same object, so either the worker records
            // its thread before timedOut is set and can be aborted, or it sees timedOut and
            // returns without running action.
            Action wrappedAction = () =>
            {
                // Captured so the timeout path can abort the worker. It is only set once the
                // delegate starts running, and a busy thread pool may start it after the timeout.
                lock (action)
                {
                    if (timedOut)
                    {
                        return;
                    }
                    threadToKill = Thread.CurrentThread;
                }
                action();
            };

            // BeginInvoke queues the wrapper on the thread pool; WaitOne returns true only if it
            // finishes within the limit.
            IAsyncResult result = wrappedAction.BeginInvoke(null, null);
            if (result.AsyncWaitHandle.WaitOne(timeoutMilliseconds))
            {
                wrappedAction.EndInvoke(result);
            }
            else
            {
                lock (action)
                {
                    timedOut = true;
                    if (threadToKill != null)
                    {
                        threadToKill.Abort();
                    }
                }
                throw new TimeoutException();
            }
        }
    }
}
