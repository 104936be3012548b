/*
 * Declares the quality report operations: saving a report, fetching one by id, and listing reports
 * either unfiltered or filtered by a search value and a date range.
 */
namespace JalriNo.Application.Quality
{
    using System.Collections.Generic;
    using JalriNo.Application.Core;
    using JalriNo.Domain.Quality.Entities;

    /// <summary>
    /// QualityService Interface (Application)
    /// </summary>
    public interface IQualityService : IService
    {       
        Report SaveReport(Report report);
        Report GetReport(string id);
        List<Report> GetReports(string searchValue, string FromDate, string ToDate);
        List<Report> GetReports();
    }
}
