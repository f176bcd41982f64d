/*
 * Uploads files or in-memory strings to an Amazon S3 bucket and reads objects back. It always uses
 * the US East 1 region, with credentials passed on each call. Both upload methods build a client
 * from the keys, store it in the shared static field and log the request with the secret masked.
 * They then list the bucket before uploading, so a credential or bucket error comes from the
 * listing step before any transfer starts. Listing and upload failures of type AmazonS3Exception
 * are logged through Log.wl and rethrown, while GetObject writes S3 errors to the console and
 * returns.
 */
using Amazon.S3;
using Amazon.S3.Model;
using Amazon.S3.Transfer;
using System;
using System.Text;

namespace CalmeFen.Libs
{
    public class AWSUtils
    {
        /// <summary>
        /// Shared by every call: each upload method replaces it with a fresh client, and it is only
        /// passed on to ListingObjects.
        /// </summary>
        static IAmazonS3 client;

        /// <summary>
        /// Uploads the file at filePath from disk under keyName. If the bucket cannot be listed,
        /// the listing step at the start throws before the transfer begins.
        /// </summary>
        public static void UpLoadFileInBucket(string bucketName, string keyName, string filePath, string accessKeyId, string secretAccessKey, CalmeFen.Interfaces.IContext context)
        {
            
            client = new AmazonS3Client(accessKeyId, secretAccessKey, Amazon.RegionEndpoint.USEast1);
            Log.wl("[AWSUtils.UpLoadFileInBucket]" + "bucketName:" + bucketName + ", keyName: " + keyName + ", filePath: " + filePath + ", accessKeyId: " + accessKeyId + ", secretAccessKey: "
                + "***", 0, context, false);
            ListingObjects(client, bucketName, context);
            try
            {
                // The transfer uses a second client built from the same keys, separate from the
                // one stored in the static field.
                var uploadRequest = new TransferUtility(new AmazonS3Client(accessKeyId, secretAccessKey, Amazon.RegionEndpoint.USEast1));
                uploadRequest.Upload(filePath, bucketName, keyName);
                Log.wl("[AWSUtils.UpLoadfileInBucket]" + "Upload 1 completed con el nombre: " + filePath, 0, context, false);
            }
            catch (AmazonS3Exception e)
            {
                // Upload failures of type AmazonS3Exception are logged and then rethrown to the
                // caller.
                Log.wl("[AWSUtils.UpLoadfileInBucket]" + e.Message, e.InnerException, context, 0);
                throw;
            }
        }

        /// <summary>
        /// Stores content as an object under keyName. Only the exact value "UTF8" selects UTF-8
        /// bytes; any other value, including "utf8" or null, sends content through
        /// StringUtils.ToByteArray instead.
        /// </summary>
        public static void UploadFileToAWSFromString(string bucketName, string keyName, string content, string accessKeyId, string secretAccessKey, string encoding,CalmeFen.Interfaces.IContext context)
        {
            client = new AmazonS3Client(accessKeyId, secretAccessKey, Amazon.RegionEndpoint.USEast1);
            Log.wl("[AWSUtils.UploadFileToAWSFromString]" + "bucketName:" + bucketName + ", keyName: " + keyName + ", filePath: " + content + ", accessKeyId: " + accessKeyId + ", secretAccessKey: "
                + "***", 0, context, false);
            ListingObjects(client, bucketName, context);
            try
            {
                var uploadRequest = new TransferUtility(new AmazonS3Client(accessKeyId, secretAccessKey, Amazon.RegionEndpoint.USEast1));
                byte[] data;
                if(encoding=="UTF8"){
                    UTF8Encoding utf = new UTF8Encoding();
                    data = utf.GetBytes(content);
                }else{
                    data=StringUtils.ToByteArray(content);
                }
                // The stream wraps the byte array directly and is disposed once the synchronous
                // Upload call returns.
                using (System.IO.MemoryStream ms = new System.IO.MemoryStream(data))
                {
                    uploadRequest.Upload(ms, bucketName, keyName);
                }
                Log.wl("[AWSUtils.UploadFileToAWSFromString]" + "Upload 1 completed con el contenido: " + content, 0, context, false);
            }
            catch (AmazonS3Exception e)
            {
                Log.wl("[AWSUtils.UploadFileToAWSFromString]" + e.Message, e.InnerException, context, 0);
                throw;

            }
        }

       

        /// <summary>
        /// Walks every object in the bucket page by page and logs each key and size; the upload
        /// methods run it before transferring. MaxKeys = 2 caps each response at two keys, so a
        /// bucket of five objects takes three requests.
        /// </summary>
        public static void ListingObjects(IAmazonS3 client, String bucketName,CalmeFen.Interfaces.IContext context)
        {
            try
            {
                ListObjectsRequest request = new ListObjectsRequest
                {
                    BucketName = bucketName,
                    MaxKeys = 2
                };
                do
                {
                    ListObjectsResponse response = client.ListObjects(request);

                    // Process response.
                    foreach (S3Object entry in response.S3Objects)
                    {
                        Log.wl("[AWSUtils. ListingObjects]" + ".key = {0} size = {1}" + entry.Key + entry.Size,0,context, false);
                    }

                    // If response is truncated, set the marker to get the next 
                    // set of keys.
                    if (response.IsTruncated)
                    {
                        // The next request starts after NextMarker, continuing from where the
                        // truncated page stopped.
                        request.Marker = response.NextMarker;
                    }
                    else
                    {
                        // Setting the request to null is what ends the do-while loop.
                        request = null;
                    }
                } while (request != null);
            }
            catch (AmazonS3Exception amazonS3Exception)
            {
                // The two credential error codes get a hint about the keys; every other S3 error
                // gets its message logged. Both paths rethrow, and exceptions of other types are
                // not caught here at all.
                if (amazonS3Exception.ErrorCode != null &&
                    (amazonS3Exception.ErrorCode.Equals("InvalidAccessKeyId")
                    ||
                    amazonS3Exception.ErrorCode.Equals("InvalidSecurity")))
                {
                    Log.wl("[AWSUtils. ListingObjects]" + ".Check the provided AWS Credentials.",0, context, false);
                    Log.wl("[AWSUtils. ListingObjects]" + ".To sign up for service, go to http://aws.amazon.com/s3" , 0, context, false);
                }
                else
                {
                    Log.wl("[AWSUtils. ListingObjects]" + ".Error occurred. Message:'{0}' when listing objects"+amazonS3Exception.Message, 0, context, false);
                }
                throw;
            }
        }

        /// <summary>
        /// Fetches the object and discards its body. An AmazonS3Exception is written to the console
        /// and not passed on, while other exceptions still reach the caller.
        /// </summary>
        public static void GetObject(IAmazonS3 client, string keyName, string bucketName, string accessKeyId, string secretAccessKey)
        {
           
            try
            {
                Console.WriteLine("Retrieving (GET) an object");
                String responseBody = ReadObjectData(client, keyName, bucketName, accessKeyId, secretAccessKey);
            }
            catch (AmazonS3Exception e)
            {
                Console.WriteLine(e.Message, e.InnerException);
            }
        }

        /// <summary>
        /// Opens a client from the keys, disposed when the outer using block ends, and returns the
        /// object's whole body read as text through a StreamReader.
        /// </summary>
        static string ReadObjectData(IAmazonS3 client, string keyName, string bucketName, string accessKeyId, string secretAccessKey)
        {
            string responseBody = "";
            AmazonS3Client amazonClient = new AmazonS3Client(accessKeyId, secretAccessKey, Amazon.RegionEndpoint.USEast1); 
            client = amazonClient;
            using (amazonClient)
            {
                GetObjectRequest request = new GetObjectRequest
                {
                    BucketName = bucketName,
                    Key = keyName
                };
                using (GetObjectResponse response = client.GetObject(request))
                {
                    using (System.IO.Stream responseStream = response.ResponseStream)
                    {
                        using (System.IO.StreamReader reader = new System.IO.StreamReader(responseStream))
                        {
                            // The title is read from the object's user metadata and only printed;
                            // reading the body does not depend on it.
                            string title = response.Metadata["x-amz-meta-title"]; // Assume you have "title" as medata added to the object.
                            Console.WriteLine("The object's title is {0}", title);
                            responseBody = reader.ReadToEnd(); // Now you process the response body.
                        }
                    }
                }
            }

            return responseBody;
        }

    }
}
