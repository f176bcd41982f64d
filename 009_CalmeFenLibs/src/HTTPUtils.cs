/*
 * Sends HTTP requests synchronously and packs each reply into a CallRPCResponse holding the body,
 * the response headers and the numeric status code. CallRPCBinary and CallRPC share the same body
 * rules: POST sends a form or JSON body, GET merges the data into the query string through
 * BuildGetURL, PUT sends JSON, and DELETE sends no body. Both apply caller headers through
 * AddRequestHeaders before sending. CallRPC also picks a content type, attaches authorization,
 * decompresses replies and decodes the body to a string. CallRPC2 makes a similar call through
 * RestSharp and returns only the raw body text.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Web;
using CalmeFen.Interfaces;

namespace CalmeFen.Libs
{
    public class HTTPUtils
    {
        public HTTPUtils()
        {
        }

        /// <summary>
        /// Result shape shared by CallRPCBinary and CallRPC; fields are set once from the
        /// HttpResponseMessage.
        /// </summary>
        public class CallRPCResponse
        {
            /// <summary>
            /// Holds a byte[] when filled by CallRPCBinary and a string when filled by CallRPC, so
            /// callers must cast according to which method they called.
            /// </summary>
            public object content { get; set; }
            /// <summary>
            /// Response headers only, not content headers such as Content-Type; a header with
            /// several values is joined with ";", so two Set-Cookie values become "a=1;b=2".
            /// </summary>
            public IDictionary<string,string> headers { get; set; }
			public int responseCode { get; set; }
        }

        /// <summary>
        /// Returns the raw response bytes; method is matched case-insensitively through ToUpper, so
        /// "post" and "POST" both take the form branch.
        /// </summary>
        public static CallRPCResponse CallRPCBinary(string url, Dictionary<string, string> data, Dictionary<string, string> header, string method)
        {
            Log.wl($"[HTTPUtils.CallRPC]data:{JsonConvert.SerializeObject(data)}");
            Log.wl($"[HTTPUtils.CallRPC]header:{JsonConvert.SerializeObject(header) }");
            Log.wl($"[HTTPUtils.CallRPC]url:{JsonConvert.SerializeObject(url)}");
            Log.wl($"[HTTPUtils.CallRPC]method:{JsonConvert.SerializeObject(method)}");

            using (var httpClient = new HttpClient())
            {
                // Twenty minutes, fixed here, unlike CallRPC, which reads its timeout from
                // Application.
                httpClient.Timeout = new TimeSpan(0, 20, 0);
                // Headers go on DefaultRequestHeaders, which is safe only because this client is
                // created and disposed within this call.
                AddRequestHeaders(header, httpClient);

                byte[] result;

                // Each branch blocks on .Result, so a network failure surfaces as an
                // AggregateException wrapping the real error.
                if (method.ToUpper() == "POST")
                {
                    // Data is sent as key=value pairs joined by "&"; a null dictionary makes
                    // FormUrlEncodedContent throw.
                    var content = new FormUrlEncodedContent(data);
                    var httpResult = httpClient.PostAsync(url, content).Result;
                    result = httpResult.Content.ReadAsByteArrayAsync().Result;

                    return new CallRPCResponse
                    {
                        content = result,
                        headers = httpResult.Headers.ToDictionary(a => a.Key, a => string.Join(";",a.Value)),
                        responseCode = (int)httpResult.StatusCode
                    };
                }
                else if (method.ToUpper() == "GET")
                {
                    // GET carries no body; the dictionary entries become query parameters instead.
                    var httpResult = httpClient.GetAsync(BuildGetURL(url, data)).Result;
                    result = httpResult.Content.ReadAsByteArrayAsync().Result;

                    return new CallRPCResponse
                    {
                        content = result,
                        headers = httpResult.Headers.ToDictionary(a => a.Key, a => string.Join(";", a.Value)),
                        responseCode = (int)httpResult.StatusCode
                    };
                }
                else if (method.ToUpper() == "PUT")
                {
                    // PUT always sends the dictionary as a JSON object, whatever the caller's
                    // headers say.
                    var content = new StringContent(JsonConvert.SerializeObject(data), Encoding.UTF8, "application/json");
                    var httpResult = httpClient.PutAsync(url, content).Result;
                    result = httpResult.Content.ReadAsByteArrayAsync().Result;

                    return new CallRPCResponse
                    {
                        content = result,
                        headers = httpResult.Headers.ToDictionary(a => a.Key, a => string.Join(";", a.Value)),
                        responseCode = (int)httpResult.StatusCode
                    };
                }
                else if (method.ToUpper() == "DELETE")
                {
                    var httpResult = httpClient.DeleteAsync(url).Result;
                    result = httpResult.Content.ReadAsByteArrayAsync().Result;

                    return new CallRPCResponse
                    {
                        content = result,
                        headers = httpResult.Headers.ToDictionary(a => a.Key, a => string.Join(";", a.Value)),
                        responseCode = (int)httpResult.StatusCode
                    };
                }
                else
                {
                    // Any verb other than the four above is rejected here, whereas CallRPC sends
                    // it with a JSON body.
                    throw new Exception($"Unknown method '{method}'");
                }
            }
        }

        /// <summary>
        /// Merges data into the URL's existing query; a null data leaves the URL unchanged, and any
        /// non-dictionary value is refused with an exception.
        /// </summary>
        private static Uri BuildGetURL(string url, object data)
        {
            UriBuilder uri = new UriBuilder(url);

            // Parsing the current query first keeps parameters already in the URL, so "?a=1" plus
            // {a:2, b:3} becomes "?a=2&b=3".
            var query = HttpUtility.ParseQueryString(uri.Query);

            if (data is Dictionary<string, string>)
            {
                var queryParameters = new Dictionary<string, string>();
                queryParameters = (Dictionary<string, string>)data;

                foreach (var key in queryParameters.Keys)
                {
                    // The indexer replaces rather than appends, so a key already in the URL takes
                    // the dictionary's value.
                    query[key] = queryParameters[key];
                }
                
                // ToString URL-encodes the merged parameters before they are written back.
                uri.Query = query.ToString();
            }
            else
            {
                // Only a null value reaches here without throwing.
                if (data != null)
                    throw new Exception("No existe método get con un data no vacio que no sea un diccionario de strings");
            }

            return uri.Uri;

        }

        /// <summary>
        /// A null header dictionary is allowed and adds nothing.
        /// </summary>
        private static void AddRequestHeaders(Dictionary<string, string> header, HttpClient client)
        {
            if (header != null)
            {
                foreach (var key in header.Keys)
                {
                    // Content headers such as Content-Type are refused by request headers, and
                    // TryAddWithoutValidation just returns false, which is why CallRPC reads
                    // Content-Type itself to build its body.
                    client.DefaultRequestHeaders.TryAddWithoutValidation(key, header[key]);
                }
            }
        }

        /// <summary>
        /// Returns the body decoded to a string; data may be a string, a dictionary or any object
        /// that Json.NET can serialize, depending on the branch taken.
        /// </summary>
        public static CallRPCResponse CallRPC(string url, object data, Dictionary<string, string> header, string method, string authHeader, IContext context, string contentType = "application/json", Encoding encoding = null)
        {
            try
            {
                Log.wl($"[HTTPUtils.CallRPC]url:{JsonConvert.SerializeObject(url)}",0, context);
                Log.wl($"[HTTPUtils.CallRPC]data:{JsonConvert.SerializeObject(data)}", 0, context);

                //Activar TLS1.0,1.1, y 1.2.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

                // A non-empty "Content-Type" entry wins over "content-type"; other casings are not
                // checked and leave the contentType argument in force.
                if (header != null)
                {
                    if (header.ContainsKey("Content-Type") && !String.IsNullOrEmpty(header["Content-Type"]))
                    {
                        contentType = header["Content-Type"];
                    }
                    else if (header.ContainsKey("content-type") && !String.IsNullOrEmpty(header["content-type"]))
                    {
                        contentType = header["content-type"];
                    }
                }

                // Gzip and deflate replies are decompressed before the body is read, so callers
                // get plain text.
                var httpClientHandler = new HttpClientHandler();
                if (httpClientHandler.SupportsAutomaticDecompression)
                {
                    httpClientHandler.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
                }
                
                using (var httpClient = new HttpClient(httpClientHandler))
                {
                    // Application.CallRPCTimeout is read as minutes; when it has no value,
                    // HttpClient keeps its default timeout.
                    if (Application.CallRPCTimeout().HasValue)
                    {
                        httpClient.Timeout = new TimeSpan(0, Application.CallRPCTimeout().Value, 0);
                    }

                    AddRequestHeaders(header, httpClient);

                    // authHeader is either "Bearer <token>" or a credential string that is
                    // Base64-encoded whole for Basic auth.
                    if (authHeader!=null)
                    {
                        byte[] byte_array = System.Text.Encoding.ASCII.GetBytes(authHeader);
                        AuthenticationHeaderValue auth;
                        if (authHeader.StartsWith("Bearer"))
                        {
                            // Substring(7) drops "Bearer " including the space, so "Bearer abc"
                            // sends the token "abc".
                            auth = new AuthenticationHeaderValue("Bearer",authHeader.Substring(7));
                        }
                        else
                        {
                            // The ASCII bytes of the whole string are encoded, so "user:pass" is
                            // sent as "Basic dXNlcjpwYXNz".
                            auth = new AuthenticationHeaderValue("Basic",Convert.ToBase64String(byte_array));
                        }
                        httpClient.DefaultRequestHeaders.Authorization = auth;
                    }

                    HttpResponseMessage httpResult;

                    if (method.ToUpper() == "POST")
                    {
                        // Form encoding is chosen by contentType, which may come from the header
                        // dictionary or from the argument.
                        if (contentType == "application/x-www-form-urlencoded")
                        {

                            Dictionary<string, string> d;

                            if (data is Dictionary<string, string>)
                            {
                                 d = (Dictionary<string, string>)data;
                            }
                            else
                            {
                                // Data that is not a string dictionary must be a
                                // Dictionary<string, object>; each value is flattened with
                                // ToString, and any other type fails this cast.
                                d = ((Dictionary<string, Object>)data).ToDictionary(k => k.Key, k => k.Value.ToString());
                            }


                            var content = new FormUrlEncodedContent(d);
                            httpResult = httpClient.PostAsync(url, content).Result;      
                        }
                        else if (header != null && header.ContainsKey("Content-Type") && header["Content-Type"]=="multipart/form-data")
                        {
                            // The boundary includes the current time so each upload gets a
                            // different separator.
                            using (var multipartFormDataContent = new MultipartFormDataContent("Upload----" + DateTime.Now.ToString(System.Globalization.CultureInfo.InvariantCulture)))
                            {
                                object file;
                                // Only the first entry's value is sent, and it must be a byte[];
                                // it goes out under the part name and file name "file".
                                if (data is Dictionary<string, object>)
                                {
                                    KeyValuePair<string, Object> first = ((Dictionary<string, Object>)data).First();
                                    file = first.Value; 
                                }
                                else
                                {
                                    KeyValuePair<object,object> first = ((Dictionary<object, Object>)data).First();
                                    file = first.Value;
                                }

                                // The stream wraps the caller's byte array and is disposed
                                // together with the multipart content.
                                var fileStreamContent = new MemoryStream((byte[])file);
                                multipartFormDataContent.Add(new StreamContent(fileStreamContent), "file", "file");

                                httpResult = httpClient.PostAsync(url, multipartFormDataContent).Result;
                            }
                        }
                        else
                        {
                            string dataString;

                            // Strings are sent verbatim so that pre-serialized JSON or XML is not
                            // serialized a second time.
                            if (data is string)
                            {
                                dataString = (string)data;
                            }
                            else
                            {
                                dataString = JsonConvert.SerializeObject(data);
                            }

                            var content = new StringContent(dataString, Encoding.UTF8, contentType);
                            httpResult = httpClient.PostAsync(url, content).Result;
                        }
                    }
                    else if (method.ToUpper() == "GET")
                    {
                        // As in CallRPCBinary, data must be null or a string dictionary.
                        httpResult = httpClient.GetAsync(BuildGetURL(url, data)).Result;
                    }
                    else if (method.ToUpper() == "PUT")
                    {
                        // PUT ignores contentType and always sends JSON.
                        var content = new StringContent(JsonConvert.SerializeObject(data), Encoding.UTF8, "application/json");
                        httpResult = httpClient.PutAsync(url, content).Result;
                    }
                    else if (method.ToUpper() == "DELETE")
                    {
                        httpResult = httpClient.DeleteAsync(url).Result;
                    }
                    else
                    {
                        // Any other verb, such as PATCH, is sent through a hand-built request with
                        // a JSON body.
                        var dataString = JsonConvert.SerializeObject(data);

                        var request = new HttpRequestMessage(new HttpMethod(method.ToUpper()), url);
                        request.Content = new StringContent(dataString, Encoding.UTF8, "application/json");
                        httpResult = httpClient.SendAsync(request).Result;
                    }

                    string result;

                    // With no encoding given, ReadAsStringAsync uses the charset from the response
                    // headers; passing one forces that decoding regardless.
                    if (encoding == null)
                    {
                        result = httpResult.Content.ReadAsStringAsync().Result;
                    }
                    else
                    {
                        var bytes = httpResult.Content.ReadAsByteArrayAsync().Result.ToArray();
                        result = encoding.GetString(bytes, 0, bytes.Length);

                    }

                    return new CallRPCResponse
                    {
                        content = result,
                        headers = httpResult.Headers.ToDictionary(a => a.Key, a => string.Join(";", a.Value)),
                        responseCode = (int)httpResult.StatusCode
                    };
                }

            }
            catch (System.AggregateException ae)
            {
                // Blocking on .Result wraps network errors in AggregateException, so they are
                // logged here before being rethrown.
                Log.wl($"[HTTPUtils.CallRPC]Error:{ ae.Message}");

                if (ae.InnerException != null)
                {
                    Log.wl($"[HTTPUtils.CallRPC]Error (inner):{ ae.InnerException.Message}");
                }

                // A single inner exception is rethrown on its own so callers can catch
                // HttpRequestException or TaskCanceledException directly.
                if (ae.InnerExceptions.Count == 1)
                {
                    throw ae.InnerExceptions[0];
                }
                else
                {
                    throw;
                }

            }

            
        }

        /// <summary>
        /// Returns only the response body text, with no status code or headers, so callers cannot
        /// tell an error reply from a success.
        /// </summary>
        public static string CallRPC2(string url, object data, Dictionary<string, string> header, string method, IContext context)
        {

            Log.wl($"[HTTPUtils.CallRPC]data:{JsonConvert.SerializeObject(data)}", 0, context);
            Log.wl($"[HTTPUtils.CallRPC]header:{JsonConvert.SerializeObject(header) }", 0, context);
            Log.wl($"[HTTPUtils.CallRPC]url:{JsonConvert.SerializeObject(url)}", 0, context);
            Log.wl($"[HTTPUtils.CallRPC]method:{JsonConvert.SerializeObject(method)}", 0, context);

            //Activar TLS1.0,1.1, y 1.2.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            // The full url becomes the client's base address, and the request adds no further
            // path.
            var client = new RestSharp.RestClient(url);

            RestSharp.RestRequest request;
            if (method.ToUpper() == "GET")
            {
                request = new RestSharp.RestRequest();

                request.Method = RestSharp.Method.Get;

            }
            else if (method.ToUpper() == "POST")
            {
                request = new RestSharp.RestRequest();

                request.Method = RestSharp.Method.Post;
                
                request.AddJsonBody(data);

            }
            else
            {
                request = new RestSharp.RestRequest();

                // Other verbs are parsed case-insensitively into RestSharp.Method, so "put" works,
                // while an unknown name makes Enum.Parse throw.
                request.Method = (RestSharp.Method)Enum.Parse(typeof(RestSharp.Method), method, true);
                
                request.AddJsonBody(data);
                
            }

            // header is iterated without a null check, so callers must pass a dictionary, even an
            // empty one.
            foreach (var key in header.Keys)
            {
                request.AddHeader(key, header[key]);
            }

            // Blocks until the call completes.
            var response = client.ExecuteAsync(request).Result;

            var content = response.Content; // Raw content as string

            return content;

        }
    }
}
