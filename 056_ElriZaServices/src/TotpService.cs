/*
 * Generates six-digit TOTP codes from a shared secret that arrives in encoded form, either through
 * UpdateTOTPSecret or through OnTotpSecretResponse. Decoding maps each character through a
 * substitution alphabet chosen by the input's length, rotates the characters by a fixed offset and
 * base64-decodes the result into the base32 secret. Only the first non-blank secret is kept. Reads
 * and writes of the secret go through a semaphore.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.PipeCommunication;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using OtpNet;
using System;
using System.Threading;
using System.Threading.Tasks;
using static ElriZa.Services.Contracts.Constants.Constants;
using ValbeLio.Api.Model;
using ElriZa.Services.DI;
using ElriZa.Utilities.Extensions;
using ElriZa.Services.Logging;
using Environment = System.Environment;

namespace ElriZa.Services
{
    public partial class TotpService : ITotpService
    {
        /// <summary>
        /// Target alphabet: a character found at position i of a substitution alphabet is replaced
        /// by the character at position i here.
        /// </summary>
        private const string base64 = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/=";
        private const string base64Sub1 = "nXsq8jp6YA1te7TvzuGNx~m3O4WfkV_Mc5rBKLDyCI2gEZh9JHSRi0PaFw-olUQdb";
        private const string base64Sub3 = "9muOPpIkLaWz75H82rUVBQe~fwqd6TDSbEAyg1Rtsh_vGJCic0jnNolYX-ZK3xF4M";
        private const string base64Sub5 = "IQxCKsHAX6MR9YZbrTVgpUE0-twWP2jDf4_Bulim~aLzOqvkncNSeo8351hFd7yGJ";
        private const string base64Sub7 = "1Yk2yv4JX7UCKoch9miFs5reT3EPDQq_6b~gzRO8dIajnLAlSpHGN-Bwxf0WMZuVt";
        /// <summary>
        /// Only this offset's remainder modulo the key length matters; for a 44-character key it is
        /// 174 % 44 = 42.
        /// </summary>
        private const int rotationKey = 174;

        private readonly ValbeLio.Api.Model.Environment _serviceOptionsEnv;
        private readonly ILeapCommunicationService _leapCommunicationService;
        private readonly IHostApplicationOptions _hostApplicationOptions;
        private readonly Services.Logging.ILogger _logger;

        private string _totpSecret;
        private TaskCompletionSource<string> _totpSecretCompletionSource;
        /// <summary>
        /// One-slot semaphore that serializes every read and write of _totpSecret made through the
        /// TotpSecret property.
        /// </summary>
        private readonly SemaphoreSlim _totpSecretSemaphore = new SemaphoreSlim(1, 1);

        public TotpService(ILeapCommunicationService leapCommunicationService, IHostApplicationOptions hostApplicationOptions, IServiceOptions serviceOptions)
        {
            _logger = LoggerFactory.Create<TotpService>();

            _leapCommunicationService = leapCommunicationService;
            _hostApplicationOptions = hostApplicationOptions;
            _serviceOptionsEnv = serviceOptions.Environment;

            RequestTOTPSecret();
        }

        private string TotpSecret
        {
            get
            {
                _totpSecretSemaphore.Wait();
                try
                {
                    return _totpSecret;
                }
                finally
                {
                    _totpSecretSemaphore.Release();
                }
            }
            set
            {
                _totpSecretSemaphore.Wait();
                try
                {
                    _totpSecret = value;
                }
                finally
                {
                    _totpSecretSemaphore.Release();
                }
            }
        }

        public string GenerateTOTP()
        {
            // The secret is read as base32 text; codes use 30-second steps, HMAC-SHA256 and 6
            // digits.
            var totps = new Totp(Base32Encoding.ToBytes(TotpSecret), 30, OtpHashMode.Sha256, 6);
            return totps.ComputeTotp();
        }

        public void UpdateTOTPSecret(string keyEncrypted)
        {
            SetTOTPSecret(keyEncrypted);
        }

        public void CheckForTotpSecret()
        {
            // A new request is made only while no non-blank secret is held.
            if (string.IsNullOrWhiteSpace(TotpSecret))
            {
                RequestTOTPSecret();
            }
        }

        private string ReplaceCharactersWithBaseSub(string keyEncrypted)
        {
            // The alphabet depends only on the length: divisibility by 3 wins over 5, then 7, else
            // the default. Length 15 picks base64Sub3, 35 picks base64Sub5, 49 picks base64Sub7
            // and 44 picks base64Sub1.
            var baseSubs = GetCorrespondingDecodingSub(keyEncrypted.Length);
            var keyEncryptedReplaced = new System.Text.StringBuilder(keyEncrypted);
            for (var i = 0; i <= keyEncrypted.Length - 1; i++)
            {
                // Characters absent from the chosen alphabet are copied unchanged.
                var index = baseSubs.IndexOf(keyEncrypted[i]);
                if (index >= 0)
                {
                    keyEncryptedReplaced[i] = base64[index];
                }
            }

            return keyEncryptedReplaced.ToString();
        }

        private string RotateKey(string updatedKey)
        {
            var ml = updatedKey.Length;
            var rotatedKey = new char[ml];

            // The operators bind left to right, giving the negated remainder: length 44 gives
            // -(174 % 44) = -42. An empty key makes 174 % 0 throw DivideByZeroException.
            var index = rotationKey % ml * -1;
            for (var j = ml - 1; j >= 0; j--)
            {
                var currentIndex = j + index;
                if (currentIndex < 0)
                {
                    // Each character moves left by the offset with wraparound: with length 44,
                    // j=43 lands at 1 and j=10 at 10-42+44=12.
                    currentIndex = ml + currentIndex;
                }
                rotatedKey[currentIndex] = updatedKey[j];
            }

            return string.Join("", rotatedKey);
        }

        private string GetCorrespondingDecodingSub(int length)
        {
            if (length % 3 == 0)
            {
                return base64Sub3;
            }

            if (length % 5 == 0)
            {
                return base64Sub5;
            }

            if (length % 7 == 0)
            {
                return base64Sub7;
            }

            return base64Sub1;
        }

        private void ProcessTOTPSecretPayload(object sender, string e)
        {
            if (!string.IsNullOrWhiteSpace(e))
            {
                var jsonObject = JObject.Parse(e);
                // A body without payload.data throws here instead of being ignored.
                var keyEncrypted = jsonObject["payload"]["data"].ToString();
                SetTOTPSecret(keyEncrypted);
            }

            // Pending waiters are completed even when the payload was blank, so they can receive a
            // null secret.
            _totpSecretCompletionSource?.TrySetResult(_totpSecret);
        }

        private void SetTOTPSecret(string keyEncrypted)
        {
            // Making sure we don't have the value assigned before to always keep the first one and ignore the rest, which at the end of the day should be the same.
            if (string.IsNullOrWhiteSpace(TotpSecret))
            {
                // Pipeline: substitute characters, rotate positions, then base64-decode into the
                // base32 secret that GenerateTOTP reads.
                var replacedKeyEncrypted = ReplaceCharactersWithBaseSub(keyEncrypted);
                var rotatedKey = RotateKey(replacedKeyEncrypted);
                TotpSecret = rotatedKey.Base64Decode();
            }
        }

        void OnTotpSecretResponse(object sender, string e)
        {
            // Event-shaped entry point that only forwards to ProcessTOTPSecretPayload.
            ProcessTOTPSecretPayload(sender, e);
        }

    }
}
