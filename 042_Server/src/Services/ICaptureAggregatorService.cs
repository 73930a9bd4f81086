using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using Data;
using Data.Extensions;
using Data.Models;
using Data.Queries;
using Data.Queries.Captures;
using GarneRo.Core;
using GarneRo.Core.Extensions;
using SharedDataModels;

namespace Server.Services
{
    public interface ICaptureAggregatorService
    {
        IEnumerable<DatabaseIndexed<Capture>> Captures(TimeSpan range);
        IEnumerable<DatabaseIndexed<Capture>> Captures(string user, DateTime anchor, int limit, CaptureFilters filters);
        long CaptureCount(string user, DateTime anchor, CaptureFilters filters);
        IDictionary<string, long> GroupByFieldAndCount(string user, CaptureField field, CaptureFilters filters);
        IDictionary<string, IDictionary<string, long>> GroupByFieldWithGranularityAndCount(string user, CaptureField field, CaptureFilters filters, CaptureGroupingGranularity granularity);
        IEnumerable<TimelineEntry> Timeline(string username, DateTime startDate, DateTime endDate, int maxEvents);
        DatabaseIndexed<Capture> Capture(string user, long databaseId, long captureId);
        DatabaseIndexed<Capture> CreateCapture(DatabaseIndexed<CaptureContent> capture);
        bool UpdateCapture(CaptureWithOrigin capture);
        bool HasAccessToCapture(string user, long databaseId, long captureId);
        T TryQuery<T>(Func<T> queryFunc, Func<DatabaseNotFoundException, T> exceptionHandler);
    }
}
