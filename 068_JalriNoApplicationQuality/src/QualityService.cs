/*
 * Persists quality reports through a repository while moving their images to and from blob storage
 * in one fixed container. Saving first gives images missing ids and paths, starts one background
 * upload or delete per added or deleted image using a copy of that image, strips image content
 * from the report, waits for every task, and only then saves the report. Fetching loads the report
 * and fills in each image's base64 content by downloading it in turn. Timings build up in
 * in-memory strings that are rewritten in full to log files beside the application.
 */
namespace JalriNo.Application.Quality
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.IO;
    using System.Threading;
    using System.Threading.Tasks;
    using Infra.Data.Quality;
    using GalviNor.Azure.CrossCutting;
    using JalriNo.Application.Core;
    using JalriNo.Common.DataAccess;
    using JalriNo.DataAccess;
    using JalriNo.Domain.Quality.Entities;

    /// <summary>
    /// QualityService Class
    /// </summary>
    public class QualityService : Service, IQualityService
    {        
        /// <summary>
        /// Timing text for saves and uploads, guarded by logsLock because uploads append from
        /// background tasks; the whole text is rewritten to Log.txt each time.
        /// </summary>
        private string logs;
        /// <summary>
        /// Fetch timings, rewritten in full to LogDownload.txt after each GetReport call.
        /// </summary>
        private string logsDownloading;
        /// <summary>
        /// Upload retry counts keyed by managed thread id; a retry recurses on the same thread, so
        /// one entry tracks one upload's attempts. The dictionary is also its own lock.
        /// </summary>
        private Dictionary<int,int> RetryCounters;
        private readonly object logsLock = new object();
        protected QualityRepository<Report> report;
        protected string containerName;

        public QualityService(string ConnectionStringName) : base(ConnectionStringName)
        {
            Initialize();
        }

        /// <summary>
        /// Hides the base Initialize and runs it first, then builds the repository from
        /// ConnectionStringName.
        /// </summary>
        public new void Initialize()
        {
            base.Initialize();
            this.report = new QualityRepository<Report>(this.ConnectionStringName);
            this.containerName = "jalrinocontainer";
            this.RetryCounters = new Dictionary<int, int>();
            logs = string.Empty;
            logsDownloading = string.Empty;
        }
        /// <summary>
        /// Save a report
        /// </summary>
        /// <param name="report">Report</param>
        /// <returns>Report</returns>
        public Report SaveReport(Report report)
        {
            var sw = Stopwatch.StartNew();
            var imageTasks = new List<Task>();

            // Prepare images
            foreach(ReportImage image in report.ReportImages)
            {   
                // Ids are upper-cased GUID strings and also name the blob, so an image keeps its
                // id and path once they are assigned.
                if(string.IsNullOrEmpty(image.ImageId))
                {
                    image.ImageId = Guid.NewGuid().ToString().ToUpper();
                }                    
                if(string.IsNullOrEmpty(image.RelativePath))
                {
                    // An id X gives QualityReports/X.jpg; an existing path is kept, so a delete
                    // targets the blob that was stored.
                    image.RelativePath = "QualityReports/" + image.ImageId + ".jpg";
                }
            
                // The copy holds the base64 content for the background task, because the
                // original's ImageBase64 is cleared below, possibly before the task runs.
                var imageClone = new ReportImage
                {
                     Id =   image.Id,
                     RelativePath = image.RelativePath,
                     ImageId = image.ImageId,
                     ImageBase64 =  image.ImageBase64,
                     Sequence = image.Sequence,
                     Size = image.Size,
                     State = image.State
                };

                // Upload images
                if (imageClone.State == ReportImage.ObjectState.Added)
                {
                    // Only Added and Deleted images touch storage; images in any other state are
                    // left alone.
                    imageTasks.Add(Task.Run(() => uploadImageToAzure(imageClone)));
                }
                else if (imageClone.State == ReportImage.ObjectState.Deleted)
                {
                    imageTasks.Add(Task.Run(() => deleteImageFromAzure(imageClone)));
                }

                // Remove image content
                image.ImageBase64 = string.Empty;
            }

            // If any task failed, WaitAll throws an AggregateException, and the report is then not
            // saved.
            Task.WaitAll(imageTasks.ToArray());

            // Save Report
            var result = this.report.SaveReport(report);

            sw.Stop();
            // Shares logsLock with uploads, which may log from other threads.
            lock (logsLock)
            {
                logs += string.Format("Time saving report: {0}s\r\n", sw.Elapsed.TotalSeconds);
                File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "Log.txt", logs);
            }

            return result;
        }
        /// <summary>
        /// return a report
        /// </summary>
        /// <param name="id">Report Id</param>
        /// <returns>Report</returns>
        public Report GetReport(string id)
        {
            var sw = Stopwatch.StartNew();
            Report report = this.report.Get(id);
           
            // Download images
            foreach (ReportImage image in report.ReportImages)
            {
                // Downloads run one after another on the calling thread, unlike the parallel tasks
                // in SaveReport; each sets that image's ImageBase64 in place.
                downloadImageFromAzure(image);
            }
            sw.Stop();

            logsDownloading += string.Format("Time downloading report: {0}s\r\n", sw.Elapsed.TotalSeconds);
            File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "LogDownload.txt", logsDownloading);
            return report;
        }
        /// <summary>
        /// return a list of reports using filter
        /// </summary>
        /// <param name="searchValue">Report Number or Client Name</param>
        /// <param name="fromDate">From Date</param>
        /// <param name="toDate">To Date</param>
        /// <returns>List of Reports</returns>
        public List<Report> GetReports(string searchValue, string fromDate, string toDate)
        {
            // The repository does the filtering; the date strings are passed on unchanged.
            return report.GetListOfItems(searchValue, fromDate, toDate);
        }

        /// <summary>
        /// return a list of reports
        /// </summary>
        /// <returns>List of Reports</returns>
        public List<Report> GetReports()
        {
            return report.GetListOfItems();
        }
        /// <summary>
        /// Download image from Azure
        /// </summary>
        /// <param name="image">Image</param>
        private void downloadImageFromAzure(ReportImage image)
        {                      
            // Each call gets a new provider from the factory, which repeats its configuration and
            // database lookups.
            var imageString = System.Convert.ToBase64String(StorageProviderFactory.GetStorageProvider(this.ConnectionStringName).Download(image.RelativePath, containerName));
            // Add image to response
            image.ImageBase64 = imageString;
        }
        /// <summary>
        /// Delete image from Azure
        /// </summary>
        /// <param name="image">Image</param>
        private void deleteImageFromAzure(ReportImage image)
        {
            // Removes the blob at the image's stored path from the same container.
            StorageProviderFactory.GetStorageProvider(this.ConnectionStringName).Delete(image.RelativePath, containerName);
        }
        private void uploadImageToAzure(ReportImage image)
        {
            var sw = Stopwatch.StartNew();
            
            // Upload Image
            var contentType = "Images/jpg - gif - png";
            var imageData = System.Convert.FromBase64String(image.ImageBase64);
            // Only an AggregateException leads to a retry; any other exception leaves this method
            // at once.
            try
            {
                StorageProviderFactory.GetStorageProvider(this.ConnectionStringName).Upload(image.RelativePath, imageData, contentType, containerName, false);
            }
            catch (AggregateException e)
            {
                bool retry;
                lock (RetryCounters)
                {
                    if (!RetryCounters.ContainsKey(Thread.CurrentThread.ManagedThreadId))
                    {
                        RetryCounters.Add(Thread.CurrentThread.ManagedThreadId, 1);
                    }
                    // Trace: the first failure stores 1 and allows a retry (the count becomes 2).
                    // Failures at 2 and 3 also retry, and at 4 the exception is rethrown, so an
                    // upload gets at most four attempts.
                    retry = RetryCounters[Thread.CurrentThread.ManagedThreadId] <= 3;
                    if (retry)
                    {
                        RetryCounters[Thread.CurrentThread.ManagedThreadId] += 1;
                    }
                }
                if (retry)
                {
                    // Waits 100 ms and retries by recursion on the same thread, so the thread-id
                    // key finds this upload's counter.
                    Thread.Sleep(100);
                    uploadImageToAzure(image);
                }
                else
                {
                    throw e;
                }                
            }

            // Clears this thread's counter after a successful upload, so the next upload on the
            // thread starts counting from scratch.
            lock (RetryCounters)
            {
                if (RetryCounters.ContainsKey(Thread.CurrentThread.ManagedThreadId))
                {
                    RetryCounters.Remove(Thread.CurrentThread.ManagedThreadId);
                }
            }

            sw.Stop();

            // The logged time includes any retries and their waits.
            lock (logsLock)
            {
                logs += string.Format("Time saving image {0}: {1}s\r\n", image.ImageId, sw.Elapsed.TotalSeconds);
                File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "Log.txt", logs);
            }
        }
    }
}
