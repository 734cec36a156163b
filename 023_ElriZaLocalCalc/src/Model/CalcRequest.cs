namespace ElriZa.LocalCalc.Model
{
    /// <summary>
    /// One engine call as the request factory builds it: method, URL, headers and body, sent as JSON (the body is an ICalcRequestBody or an array of them).
    /// </summary>
    public class CalcRequest
    {
        public CalcRequestHeaders Headers { get; set; }
        public string Method { get; set; }
        public string Url { get; set; }
        public object Body { get; set; }
    }

    public class CalcRequestHeaders
    {
        public string Authorization { get; set; }
        public string ClientId { get; set; }
        public string RequestId { get; set; }
        public string UserAgent { get; set; }
        public string LeapDataType { get; set; }
    }

    /// <summary>
    /// The engine's reply envelope; Result is Base64 text on the pipe and plain text in the response files.
    /// </summary>
    public class CalcResponse
    {
        public int StatusCode { get; set; }
        public string Result { get; set; }
    }
}
