/*
 * Sends optimization models to the NEOS server through the `INeos` XML-RPC proxy and turns the
 * returned solver text into `FlowerItemTransactionExplicit` rows. Each submit returns a job number
 * and password, which are polled with `getJobStatus` until it returns "Done" and then passed to
 * `getFinalResults`. `ConvertNeosResult` parses the UTF-8 output into (name, indexes, value)
 * tuples. `NeosResultsToReportsDecode` maps those indexes to real ids through `WeekIndexED`,
 * `VarietyIndexED` and `FacilityIndexED`. `NeosResultsToReportsEncode` keeps them raw for later
 * matching and `DecodeNeosReports` maps them afterwards. The remaining helpers read numbers from
 * solver logs and write `param Name := ...;` data blocks keyed by encoded variety indexes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CookComputing.XmlRpc;
using MoreLinq;

namespace JalriNo.Farming.OptimizationModel
{
  

    public partial class Planning
    {
        /// <summary>
        /// Submits one job per variety number and only then collects results, so all jobs can run
        /// on the server at the same time. No call is retried, so any exception from the proxy
        /// leaves this method at once.
        /// </summary>
        internal List<FlowerItemTransactionExplicit> PlantingPlanGenerationByNeosV(string Model)
        {
            var finalResult = new List<FlowerItemTransactionExplicit>();
            string xmlRpcModel = "";
            List<Tuple<string, string>> JobNumberAndPassword = new List<Tuple<string, string>>();
            // Variety numbers 1 through 151 are passed as strings to `SetVarietyToModel`, giving
            // 151 submitted jobs.
            for (int Variety = 1; Variety < 152; Variety++)
            {
                xmlRpcModel = SetVarietyToModel(Model, Variety.ToString());
                INeos neos = NeosProxy();
                var resultSubmit = neos.submitJob(xmlRpcModel);
                // Element 0 of the submit result is the job number and element 1 is the password;
                // both are kept as strings and the number is parsed back with `Convert.ToInt32`
                // when polling.
                JobNumberAndPassword.Add(new Tuple<string, string>(resultSubmit.GetValue(0).ToString(), resultSubmit.GetValue(1).ToString()));
            }
            // Jobs are waited on strictly in submission order, so decoded rows come out grouped by
            // variety in that order even if a later job finishes first.
            for(int Variety = 0; Variety < JobNumberAndPassword.Count; Variety++)
            {
                string result = "";
                INeos neos = NeosProxy();
                // Polls back to back with no pause until the status string is exactly "Done"; any
                // other status keeps the loop going.
                while (result != "Done")
                {
                    result = neos.getJobStatus(Convert.ToInt32(JobNumberAndPassword[Variety].Item1), JobNumberAndPassword[Variety].Item2);
                }
                byte[] rawOutputData = neos.getFinalResults(Convert.ToInt32(JobNumberAndPassword[Variety].Item1), JobNumberAndPassword[Variety].Item2);
                var solution = System.Text.Encoding.UTF8.GetString(rawOutputData);
                finalResult.AddRange(NeosResultsToReportsDecode(ConvertNeosResult(solution)));
            }

            return finalResult;
        }

        /// <summary>
        /// Solves in two stages. First, three batch variants of `Model` are solved and their rows
        /// are split by variety and batch. Then `BatchModel` is filled with that data and solved,
        /// and its "Batch" entries pick which (variety, batch) row sets form the final plan. Every
        /// server call is retried after any exception.
        /// </summary>
        internal List<FlowerItemTransactionExplicit> PlantingPlanGenerationByNeosByVarietyBatch(string Model)
        {
            var VarietyBatch = new Dictionary<Tuple<int, int>, List<FlowerItemTransactionExplicit>>();
            // The first entry of `Solvers` is written into the model once, so all three batch jobs
            // use the same solver.
            Model = InsertSolverToModel(Model, Solvers[0]);
            string xmlRpcModel = "";
            List<Tuple<string, string>> JobNumberAndPassword = new List<Tuple<string, string>>();
            // Runs parallel to `JobNumberAndPassword`: `job[k]` is the batch number (1 to 3) of
            // the k-th submitted job. It becomes the second part of the `VarietyBatch` key.
            List<int> job = new List<int>();
            bool connectN = true;
            for (int batch = 1; batch <= 3; batch++)
            {
                // The model receives a zero-based batch number, so batch 1 is sent as "0" while
                // `job` records 1.
                xmlRpcModel = SetBatchToModel(Model, (batch - 1).ToString());
                INeos neos = NeosProxy();
                connectN = true;
                // Retries the submit every 5000 ms after any exception, with no retry cap. A job
                // is recorded only after a submit succeeds, so `job` and `JobNumberAndPassword`
                // stay the same length and order.
                while (connectN) {
                    try
                    {
                        var resultSubmit = neos.submitJob(xmlRpcModel);
                        JobNumberAndPassword.Add(new Tuple<string, string>(resultSubmit.GetValue(0).ToString(), resultSubmit.GetValue(1).ToString()));
                        job.Add(batch);
                        connectN = false;
                    }
                    catch (Exception)
                    {
                        System.Threading.Thread.Sleep(5000);
                    }
                }
                    
                
            }
            string result = "";
            // `Variety` here indexes submitted jobs, not varieties; it picks the matching entries
            // of `JobNumberAndPassword` and `job`.
            for (int Variety = 0; Variety < JobNumberAndPassword.Count; Variety++)
            {
                result = "";
                INeos neos = NeosProxy();
                // Each status call is retried on exceptions in the inner loop, while the outer
                // loop keeps polling until "Done".
                while (result != "Done")
                {
                    connectN = true;
                    while (connectN) {
                        try
                        {
                            result = neos.getJobStatus(Convert.ToInt32(JobNumberAndPassword[Variety].Item1), JobNumberAndPassword[Variety].Item2);
                            connectN = false;
                        }
                        catch (Exception)
                        {
                            System.Threading.Thread.Sleep(5000);
                        }
                    }

                }
                connectN = true;
                string solution = "";
                while (connectN)
                {
                    try
                    {
                        byte[] rawOutputData = neos.getFinalResults(Convert.ToInt32(JobNumberAndPassword[Variety].Item1), JobNumberAndPassword[Variety].Item2);
                        solution = System.Text.Encoding.UTF8.GetString(rawOutputData);
                        connectN = false;
                    }
                    catch (Exception)
                    {
                        System.Threading.Thread.Sleep(5000);
                    }
                }

                // Encoding keeps the solver's own index numbers, so `FlowerVarietyId` can be
                // compared with the loop counter `Variety2` below.
                var reportsEncoded = NeosResultsToReportsEncode(ConvertNeosResult(solution));
                // Stores one list per (variety, batch) pair. For 2 varieties and 3 jobs that gives
                // 6 keys. Keys are unique because each job has a distinct batch number, so
                // `Dictionary.Add` does not throw. Rows whose `FlowerVarietyId` is 0, such as
                // week-only reports, fall under no key and are not kept.
                for (int Variety2 = 1; Variety2 <= Varieties.Count; Variety2++)
                {
                    VarietyBatch.Add(new Tuple<int, int>(Variety2, job[Variety]), (from x in reportsEncoded
                                                                                   where x.FlowerVarietyId == Variety2
                                                                                   select x).ToList());
                }
               
            }
            // Serializes all stored batch rows over weeks `StartTime - 1` to `EndTime` and all
            // variety, facility and batch ranges. The result is the cycle data block for the
            // second-stage model.
            string cycle = PlantingBatchsToString(VarietyBatch, CreateRange(this.StartTime - 1, this.EndTime), CreateRange(1, Varieties.Count), CreateRange(1, Facilities.Count), CreateRange(1, 3));
           
            // The header carries the sizes as parameters. For example, 10 varieties, `StartTime`
            // 5, `EndTime` 30 and 4 facilities give "param nvarieties :=10; param npweeks :=5;
            // param nhweeks :=30; param nfacilities :=4; ". The `BatchModel` field is overwritten
            // with the filled text.
            BatchModel = InsertDataToModel(BatchModel, "param nvarieties :=" + Varieties.Count+ "; param npweeks :=" + this.StartTime + "; param nhweeks :=" + this.EndTime + "; param nfacilities :=" + Facilities.Count + "; ", cycle, "", "", "", "", "", "", "", "", "", "", "", "", "", "");
            result = "";
            INeos neosn = NeosProxy();
            // Placeholder until the submit below succeeds and replaces it with the real job number
            // and password.
            var resultSubmitn = new Tuple<string, string>("", "");
            connectN = true;
            while (connectN)
            {
                try
                {
                    var resultSubmit = neosn.submitJob(BatchModel);
                    resultSubmitn = new Tuple<string, string>(resultSubmit.GetValue(0).ToString(), resultSubmit.GetValue(1).ToString());
                    connectN = false;
                }
                catch (Exception)
                {
                    System.Threading.Thread.Sleep(5000);
                }
            }

            while (result != "Done")
            {
                connectN = true;
                while (connectN)
                {
                    try
                    {
                        result = neosn.getJobStatus(Convert.ToInt32(resultSubmitn.Item1), resultSubmitn.Item2);
                        connectN = false;
                    }
                    catch (Exception)
                    {
                        System.Threading.Thread.Sleep(5000);
                    }
                }
               
            }
            connectN = true;
            string solutionN = "";
            while (connectN)
            {
                try
                {
                    byte[] rawOutputData = neosn.getFinalResults(Convert.ToInt32(resultSubmitn.Item1), resultSubmitn.Item2);
                    solutionN = System.Text.Encoding.UTF8.GetString(rawOutputData);
                    connectN = false;
                }
                catch (Exception)
                {
                    System.Threading.Thread.Sleep(5000);
                }
            }
            // Only "Batch" entries are kept. Their first index is the variety and their second is
            // the batch, which together form a `VarietyBatch` key. The entry's value (`Item3`) is
            // not looked at here.
            var resultsN = ConvertNeosResult(solutionN).Where(x => x.Item1 == "Batch").ToList();
            List<FlowerItemTransactionExplicit> solutionFinal = new List<FlowerItemTransactionExplicit>();
            for (int var = 0; var < resultsN.Count; var++)
            {
                // A (variety, batch) pair that the first stage never stored throws
                // `KeyNotFoundException`. A pair listed twice adds the same row objects twice.
                solutionFinal.AddRange(VarietyBatch[new Tuple<int, int>(resultsN[var].Item2[0], resultsN[var].Item2[1])]);
            }

                       
            // Only now are the raw indexes turned into real week, variety and facility ids. This
            // happens in place on the selected row objects.
            solutionFinal = DecodeNeosReports(solutionFinal);
            return solutionFinal;
        }
        /// <summary>
        /// Single-job path: one blocking submit and wait through `SendToNeos`, then the indexes are
        /// decoded directly.
        /// </summary>
        internal List<FlowerItemTransactionExplicit> PlantingPlanGenerationByNeos(string Model)
        {
            var finalResult = new List<FlowerItemTransactionExplicit>();
            string solution = SendToNeos(Model);
            var convert = ConvertNeosResult(solution);
            finalResult = NeosResultsToReportsDecode(convert);
            return finalResult;
        }

        /// <summary>
        /// Builds one row per parsed tuple and reads the index list positionally by report name.
        /// Example: ("Inventory", [3,7,2,1,4], 12) takes the final branch, giving variety
        /// `VarietyIndexED[3]` and week `WeekIndexED[7]`. Three or more indexes give facility
        /// `FacilityIndexED[2]`, a fourth gives generation 1, and Inventory gives age 4 - 1 = 3,
        /// with quantity 12.
        /// </summary>
        internal List<FlowerItemTransactionExplicit> NeosResultsToReportsDecode(List<Tuple<string, List<int>, double>> Solution)
        {
            var FlowerItemTransactions = new List<FlowerItemTransactionExplicit>();

            for (int i = 0; i < Solution.Count; i++)
            {
                FlowerItemTransactionExplicit dataRow = new FlowerItemTransactionExplicit();
                dataRow.Report = Solution[i].Item1;
                // These reports carry a single week index only.
                if (dataRow.Report == "TotalPlanting" || dataRow.Report == "Smooth" || dataRow.Report == "NucleosPlantingDecision" || dataRow.Report == "SmoothCurrentPlanting")
                {
                    dataRow.TransactionWeek = WeekIndexED[Solution[i].Item2[0]];
                }
                else if (dataRow.Report == "KeepAreaProportion")
                {
                    // Per-variety report with one index; no week is set.
                    dataRow.FlowerVarietyId = VarietyIndexED[Solution[i].Item2[0]];
                }
                else if (dataRow.Report == "AccumulatedPlanting")
                {
                    // Four indexes in the order variety, week, facility, generation.
                    dataRow.FlowerVarietyId = VarietyIndexED[Solution[i].Item2[0]];
                    dataRow.TransactionWeek = WeekIndexED[Solution[i].Item2[1]];
                    dataRow.FacilityId = FacilityIndexED[Solution[i].Item2[2]];
                    dataRow.GenerationId = Solution[i].Item2[3];
                }
                else if (dataRow.Report == "SmoothBeds" || dataRow.Report == "Beds"|| dataRow.Report == "CompleteBed")
                {
                    // The first three indexes are read as week, facility and cycle.
                    dataRow.TransactionWeek = WeekIndexED[Solution[i].Item2[0]];
                    dataRow.FacilityId = FacilityIndexED[Solution[i].Item2[1]];
                    dataRow.Cycle = Solution[i].Item2[2];
                }
                else
                {
                    // Default layout: the first index is the variety and the second is the week.
                    // Any report name not listed above needs at least two indexes or the list
                    // access throws.
                    dataRow.FlowerVarietyId = VarietyIndexED[Solution[i].Item2[0]];
                    dataRow.TransactionWeek = WeekIndexED[Solution[i].Item2[1]];
                }
                dataRow.Quantity = Solution[i].Item3;
                // Runs after the branches above. For every report with three or more indexes
                // except Missing and OrdersPlusMissing, the third index is mapped through
                // `FacilityIndexED` into `FacilityId`.
                if (Solution[i].Item2.Count >= 3 && (dataRow.Report != "Missing" && dataRow.Report != "OrdersPlusMissing"))
                {
                    dataRow.FacilityId = FacilityIndexED[Solution[i].Item2[2]];
                }
                if (dataRow.Report == "Missing" || dataRow.Report == "OrdersPlusMissing")
                {
                    // For Missing and OrdersPlusMissing the third index is an age, stored as is
                    // rather than mapped.
                    dataRow.Age = Solution[i].Item2[2];
                }
                if (Solution[i].Item2.Count >= 4)
                {
                    // A fourth index is stored raw as the generation for every report that has
                    // one.
                    dataRow.GenerationId = Solution[i].Item2[3];
                }
                if (dataRow.Report == "Inventory" || dataRow.Report == "Delivery" || dataRow.Report == "DeliveryPlanting")
                {
                    // These reports must carry a fifth index, and age is one less than it, so a
                    // fifth index of 1 gives age 0. Fewer than five indexes throws
                    // `ArgumentOutOfRangeException`.
                    dataRow.Age = Solution[i].Item2[4] - 1;
                }
                if (dataRow.Report == "Planting")
                {
                    // For Planting the fifth index is the cycle, stored raw.
                    dataRow.Cycle = Solution[i].Item2[4];
                }

                FlowerItemTransactions.Add(dataRow);

            }

            return FlowerItemTransactions;
        }

        /// <summary>
        /// Same positional layout as `NeosResultsToReportsDecode`, but variety, week and facility
        /// indexes stay as the solver numbered them, so rows can be grouped by raw variety. The
        /// SmoothBeds, Beds and CompleteBed branch is the only one that maps through the index
        /// dictionaries.
        /// </summary>
        internal List<FlowerItemTransactionExplicit> NeosResultsToReportsEncode(List<Tuple<string, List<int>, double>> Solution)
        {
            var FlowerItemTransactions = new List<FlowerItemTransactionExplicit>();
            for (int i = 0; i < Solution.Count; i++)
            {
                FlowerItemTransactionExplicit dataRow = new FlowerItemTransactionExplicit();
                dataRow.Report = Solution[i].Item1;
                // -1 marks "no week" for reports that carry none; `DecodeNeosReports` later tells
                // it apart from a real week index.
                dataRow.TransactionWeek = -1;
                if (dataRow.Report == "TotalPlanting" || dataRow.Report == "Smooth" || dataRow.Report == "NucleosPlantingDecision" || dataRow.Report == "SmoothCurrentPlanting")
                {
                    dataRow.TransactionWeek = Solution[i].Item2[0];
                }
                else if (dataRow.Report == "KeepAreaProportion")
                {
                    dataRow.FlowerVarietyId = Solution[i].Item2[0];
                }
                else if (dataRow.Report == "AccumulatedPlanting")
                {
                    dataRow.FlowerVarietyId = Solution[i].Item2[0];
                    dataRow.TransactionWeek = Solution[i].Item2[1];
                    dataRow.FacilityId = Solution[i].Item2[2];
                    dataRow.GenerationId = Solution[i].Item2[3];
                }
                else if (dataRow.Report == "SmoothBeds" || dataRow.Report == "Beds" || dataRow.Report == "CompleteBed")
                {
                    dataRow.TransactionWeek = WeekIndexED[Solution[i].Item2[0]];
                    dataRow.FacilityId = FacilityIndexED[Solution[i].Item2[1]];
                    dataRow.Cycle = Solution[i].Item2[2];
                }
                else
                {
                    dataRow.FlowerVarietyId = Solution[i].Item2[0];
                    dataRow.TransactionWeek = Solution[i].Item2[1];
                }
                dataRow.Quantity = Solution[i].Item3;
                if (Solution[i].Item2.Count >= 3 && (dataRow.Report != "Missing" && dataRow.Report != "OrdersPlusMissing"))
                {
                    dataRow.FacilityId = Solution[i].Item2[2];
                }
                if (dataRow.Report == "Missing" || dataRow.Report == "OrdersPlusMissing")
                {
                    dataRow.Age = Solution[i].Item2[2];
                }
                if (Solution[i].Item2.Count >= 4)
                {
                    dataRow.GenerationId = Solution[i].Item2[3];
                }
                if (dataRow.Report == "Inventory" || dataRow.Report == "Delivery" || dataRow.Report == "DeliveryPlanting")
                {
                    dataRow.Age = Solution[i].Item2[4] - 1;
                }
                if (dataRow.Report == "Planting")
                {
                    dataRow.Cycle = Solution[i].Item2[4];
                }

                FlowerItemTransactions.Add(dataRow);

            }

            return FlowerItemTransactions;
        }

        /// <summary>
        /// Mutates the given row objects in place and returns the same list. A week of -1 becomes
        /// 0; any other week is mapped through `WeekIndexED`. A variety or facility of 0 is treated
        /// as absent and left at 0, and other values are mapped through the index dictionaries.
        /// </summary>
        internal List<FlowerItemTransactionExplicit> DecodeNeosReports(List<FlowerItemTransactionExplicit> Reports)
        {
            for (int i = 0; i < Reports.Count; i++)
            {
                if (Reports[i].TransactionWeek != -1)
                { Reports[i].TransactionWeek = WeekIndexED[Reports[i].TransactionWeek]; }
                else
                { Reports[i].TransactionWeek = 0; }
                if (Reports[i].FlowerVarietyId != 0)
                {
                    Reports[i].FlowerVarietyId = VarietyIndexED[Reports[i].FlowerVarietyId];
                }
                if (Reports[i].FacilityId != 0)
                {
                    Reports[i].FacilityId = FacilityIndexED[Reports[i].FacilityId];
                }
            }
            return Reports;
        }
        /// <summary>
        /// Blocking round trip for one model: submit, poll until the status is "Done", then fetch
        /// the final output and decode it as UTF-8. Exceptions are not caught here.
        /// </summary>
        internal string SendToNeos(string Model)
        {
            INeos neos = NeosProxy();

            var resultSubmit = neos.submitJob(Model);
            string result = "";
            while (result != "Done")
            {
               
                result = neos.getJobStatus(Convert.ToInt32(resultSubmit.GetValue(0).ToString()), resultSubmit.GetValue(1).ToString());
            }
            byte[] rawOutputData = neos.getFinalResults(Convert.ToInt32(resultSubmit.GetValue(0).ToString()), resultSubmit.GetValue(1).ToString());
            return System.Text.Encoding.UTF8.GetString(rawOutputData);
        }
        /// <summary>
        /// Rebuilds the plan as "RestorePlan" rows. The week is shifted with `OperateWeeks(week,
        /// cycle, false)` and the cycle is raised to at least `OperateWeeks(CurrentWeek, week,
        /// true)`. The result goes into the `RestorePlan` field and nothing is returned.
        /// </summary>
        internal void RestorePlanGeneration(List<FlowerItemTransactionExplicit> PlantingPlan)
        {
            var RestorePlan = new List<FlowerItemTransactionExplicit>();
            for (int i = 0; i < PlantingPlan.Count; i++)
            {
                RestorePlan.Add(new FlowerItemTransactionExplicit() { FlowerVarietyId = PlantingPlan[i].FlowerVarietyId, FacilityId = PlantingPlan[i].FacilityId,TransactionWeek=OperateWeeks(PlantingPlan[i].TransactionWeek,PlantingPlan[i].Cycle,false), Quantity=PlantingPlan[i].Quantity,GenerationId=PlantingPlan[i].GenerationId,
                    Cycle = Math.Max( PlantingPlan[i].Cycle,OperateWeeks(CurrentWeek, PlantingPlan[i].TransactionWeek, true)), Report = "RestorePlan" });
            }
            // Rows are merged after weeks before `CurrentWeek` are moved up to it. Example: two
            // rows with equal variety, facility, generation and cycle at weeks 3 and 4, with
            // `CurrentWeek` 6 and quantities 10 and 5, become one row at week 6 with quantity 15.
            RestorePlan = (from item in RestorePlan
                           group item by new
                           {
                               TransactionWeek = Math.Max(item.TransactionWeek, CurrentWeek),
                               item.FlowerVarietyId,
                               item.FacilityId,
                               item.Report,
                               item.GenerationId,
                               item.Cycle
                           } into k
                           select new FlowerItemTransactionExplicit()
                           {
                               FlowerVarietyId = k.Key.FlowerVarietyId,
                               FacilityId = k.Key.FacilityId,
                               TransactionWeek = k.Key.TransactionWeek,
                               Quantity=k.Sum(x=>x.Quantity),
                               GenerationId=k.Key.GenerationId,
                               Cycle= k.Key.Cycle,
                               Report = "RestorePlan"
                           }).ToList();
            // `this.` is needed because the local list has the same name as the field it is
            // assigned to.
            this.RestorePlan = RestorePlan;
        }
        /// <summary>
        /// Finds the first place where a seven-character slice equals `ConstantName`, so only a
        /// name exactly seven characters long can match. From there it skips to the first digit and
        /// reads digits and dots as an invariant-culture number. Example: "Penalty: 42.75 units"
        /// with "Penalty" returns 42.75. It returns 0 when the name is not found.
        /// </summary>
        internal double GetConstantFromSolution(string solution, string ConstantName)
        {
            int i = 0;
            double valor = 0;
            bool isRightWord = false;
            // The scan stops eight characters before the end, so a name in the last few characters
            // of the text is not found.
            while (i < solution.Length-8)
            {
                if (solution.Substring(i, 7) == ConstantName)
                {
                    isRightWord = true;
                    break;
                }
                else
                {
                    i = i + 1;
                }
            }
            if (isRightWord)
            {
                string x = solution.Substring(i,1);
                int n;
                bool isNumeric = int.TryParse(x, out n);
               while (!isNumeric)
                {
                    i = i + 1;
                    x = solution.Substring(i, 1);
                    isNumeric = int.TryParse(x, out n);
                }
                string finalNumber = "";
                isNumeric = int.TryParse(x, out n);
                // Only digits and '.' are gathered, so a sign or exponent ends the number and is
                // not part of it.
                while (isNumeric||x==".")
                {
                    finalNumber = finalNumber+x ;
                    i = i + 1;
                    x = solution.Substring(i, 1);
                    isNumeric = int.TryParse(x, out n);
                }
                valor = Convert.ToDouble(finalNumber, System.Globalization.CultureInfo.InvariantCulture);
            }
            return valor;
        }
        /// <summary>
        /// Collects one number per "Solved in" occurrence: it finds the next "and " after it, then
        /// the first digit after that, and reads digits and dots. Example: "Solved in 12 iterations
        /// and 0.35 seconds" adds 0.35. Each search stays at least ten characters from the end,
        /// which also ends the outer loop.
        /// </summary>
        internal List<double> GetSolveTime(string Solution)
        {
            int i = 0;
            var SolveTime = new List<double>();
            while (i <= Solution.Length - 10)
            {
                bool right = false;
                bool right2 = false;
                bool right3 = false;
                // Each flag records that its scan stage advanced at least once, and each later
                // stage runs only when the earlier flags are set.
                while (Solution.Substring(i, 9) != "Solved in" && i <= Solution.Length - 10)
                {
                    i = i + 1;
                    right = true;
                }
                while (Solution.Substring(i, 4) != "and " && i <= Solution.Length - 10 && right)
                {
                    i = i + 1;
                    right2 = true;
                }
                string j = Solution.Substring(i, 1);
                int k;
                bool l = int.TryParse(j, out k);
                while (!l && i <= Solution.Length - 10 && right && right2)
                {
                    i = i + 1;
                    j = Solution.Substring(i, 1);
                    l = int.TryParse(j, out k);
                    right3 = true;
                }
                string x = "";
                while ((l || j == ".") && i <= Solution.Length - 10 && right && right2 && right3)
                {
                    x = x + j;
                    i = i + 1;
                    j = Solution.Substring(i, 1);
                    l = int.TryParse(j, out k);

                }
                
                double y = 0;
                // An empty string is not parsed, so a pass that finds no digits adds nothing.
                if (double.TryParse(x, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out y) && x != "")
                {
                    SolveTime.Add(y); }
            }
            return SolveTime;
        }
        /// <summary>
        /// Skips to the first ":=" and then reads each quoted entry of the form 'Name[i,j,...]'
        /// followed by a value into a (name, indexes, value) tuple. For example
        /// `'Planting[3,12,2,1,4]' 150.5` becomes ("Planting", [3,12,2,1,4], 150.5). When input
        /// ends partway through an entry, the tuples read so far are returned.
        /// </summary>
        internal List<Tuple<string, List<int>, double>> ConvertNeosResult(string solution)
        {
            int i = 0;
            while (solution.Substring(i, 2) != ":=" && i <= solution.Length-3)
            {
                i = i + 1;
            }
            string nameR = "";
            string charR = "";
            var intsR = new List<int>();
            string solutionR = "";
            var results = new List<Tuple<string, List<int>, double>>();
            while (i< solution.Length)
            {
                if (solution.Substring(i, 1) == "'")
                {
                    i = i + 1;
                    if(i >= solution.Length) { break; }
                    // A quote followed by a space or ';' starts no entry and is stepped over.
                    if (solution.Substring(i, 1) != " " && solution.Substring(i, 1) != ";")
                    {
                        nameR = "";
                        charR = solution.Substring(i, 1);

                        // The name is every character up to '['.
                        while (charR != "[")
                        {
                            nameR = nameR + charR;
                            i = i + 1;
                            if (i >= solution.Length) { return results; }
                            charR = solution.Substring(i, 1);
                        }
                        i = i + 1;
                        if (i >= solution.Length) { break; }
                        charR = solution.Substring(i, 1);
                        intsR = new List<int>();
                        // Comma-separated integers are read until the closing quote. The ']' ends
                        // the last integer, and the quote is the next character checked.
                        while (charR != "'")
                        {
                            string x = "";
                            while (charR != "," && charR != "]")
                            {
                                x = x + charR;
                                i = i + 1;
                                if (i >= solution.Length) { return results; }
                                charR = solution.Substring(i, 1);
                            }
                            // Each index goes through `Convert.ToInt16`, so it must lie between
                            // -32768 and 32767.
                            intsR.Add(Convert.ToInt16(x));
                            i = i + 1;
                            if (i >= solution.Length) { return results; }
                            charR = solution.Substring(i, 1);
                        }
                        i = i + 1;
                        if (i >= solution.Length) { break; }
                        charR = solution.Substring(i, 1);
                        while (charR == " ")
                        {
                            i = i + 1;
                            if (i >= solution.Length) { return results; }
                            charR = solution.Substring(i, 1);
                        }
                        solutionR = "";
                        int n;
                        bool isNumeric = int.TryParse(charR, out n);
                        // The value is read as digits and dots only, then parsed with the
                        // invariant culture, so "150.5" is read with '.' as the decimal point.
                        while (isNumeric || charR == ".")
                        {
                            solutionR = solutionR + charR;
                            i = i + 1;
                            if (i >= solution.Length) { return results; }
                            charR = solution.Substring(i, 1);
                            isNumeric = int.TryParse(charR, out n);
                        }
                        if (charR == " ")
                        {
                            i = i + 1;
                            if (i >= solution.Length) { break; }
                        }
                        // A ';' ends a table, so the scan jumps to the next ":=" and skips any
                        // header text before the following table.
                        if (charR == ";")
                        {
                            while (solution.Substring(i, 2) != ":=" && i <= solution.Length - 3)
                            {
                                i = i + 1;
                                if (i >= solution.Length) { return results; }
                            }
                        }
                        var Result = new Tuple<string, List<int>, double>(nameR, intsR, Convert.ToDouble(solutionR, System.Globalization.CultureInfo.InvariantCulture));
                        results.Add(Result);
                    }
                }
                else
                {
                    i = i + 1;
                    if (i >= solution.Length) { break; }
                }


            }

            return results;
        }
        /// <summary>
        /// Writes an orders table whose columns are the distinct order weeks in ascending order.
        /// Each of the first `nv` varieties gets a row with its encoded index and one rounded
        /// integer per week, or 0 when absent. Example: {(1,5):10.4, (2,6):3} with encoded
        /// varieties 1 and 2 gives "param Orders: 5 6 := 1 10 0 2 0 3;".
        /// </summary>
        internal string OrdersToString(Dictionary<Tuple<int, int>, double> EncodeOrders,int nv) {
            string orders = "param Orders: ";
            var Tweeks = (from x in EncodeOrders orderby x.Key.Item2 select x.Key.Item2).Distinct().ToList();
            orders = orders + string.Join(" ", Tweeks.Select(x=>x.ToString()).ToArray())+" :=";
            for (int x = 0; x < nv; x++)
            {

                
                orders = orders + " "+VarietyIndexDE[Varieties[x]];
                for (int y = 0; y < Tweeks.Count; y++)
                {
                   if(EncodeOrders.ContainsKey(new Tuple<int, int>(VarietyIndexDE[Varieties[x]], Tweeks[y])))
                   {
                        // `Math.Round` uses banker's rounding by default, so 2.5 is written as 2
                        // and 3.5 as 4.
                        orders = orders + " " + (int)Math.Round(EncodeOrders[new Tuple<int, int>(VarietyIndexDE[Varieties[x]], Tweeks[y])]);
                    }
                   else
                    {
                        orders = orders + " 0";
                    }
                }

            }
           orders = orders + ";";

            return orders;
        }
        /// <summary>
        /// Writes a batch table with one row for every variety and one column per value from
        /// `CreateRange(1, 3)`. Each cell is the dictionary's integer for (encoded variety, batch),
        /// or 0 when the pair is missing.
        /// </summary>
        internal string BachesToString(Dictionary<Tuple<int, int>, int> BachesDic)
        {
            string orders = "param Batchs: ";
            List<int> Batchs = CreateRange(1, 3); 
            orders = orders + string.Join(" ", Batchs.Select(x => x.ToString()).ToArray()) + " :=";
            for (int x = 0; x < Varieties.Count; x++)
            {


                orders = orders + " " + VarietyIndexDE[Varieties[x]];
                for (int y = 0; y < Batchs.Count; y++)
                {
                    Tuple<int, int> Temp = new Tuple<int, int>(VarietyIndexDE[Varieties[x]], Batchs[y]);
                    if (BachesDic.ContainsKey(Temp))
                    {
                        orders = orders + " " + BachesDic[Temp];
                    }
                    else
                    {
                        orders = orders + " 0";
                    }
                }

            }
            orders = orders + ";";

            return orders;
        }
        /// <summary>
        /// Writes "variety count" pairs for the first `nv` varieties. A variety missing from the
        /// dictionary gets 5, so {1:3} with nv 2 gives "param Gens :=  1 3 2 5;".
        /// </summary>
        internal string GensByVarietyToString(Dictionary<int, int> GensByVariety, int nv)
        {
            string GensByVarietyStr = "param Gens := ";
            for (int i = 0; i < nv; i++)
            {
                if (GensByVariety.ContainsKey(VarietyIndexDE[Varieties[i]]))
                {
                    GensByVarietyStr = GensByVarietyStr + " " + VarietyIndexDE[Varieties[i]];
                    GensByVarietyStr = GensByVarietyStr + " " + GensByVariety[VarietyIndexDE[Varieties[i]]];
                }
                else
                {
                    GensByVarietyStr = GensByVarietyStr + " "+ VarietyIndexDE[Varieties[i]]; 
                    GensByVarietyStr = GensByVarietyStr + " 5";
                }
            }
            GensByVarietyStr = GensByVarietyStr + ";";
            return GensByVarietyStr;
        }
        /// <summary>
        /// Writes "variety balance" pairs for the first `nv` varieties, with 0 for any variety not
        /// in the dictionary.
        /// </summary>
        internal string MissingBalanceToString(Dictionary<int, double> MissingBalance, int nv)
        {
            string MissingBalanceStr = "param MissingBalance := ";
            for (int i = 0; i < nv; i++)
            {
                if (MissingBalance.ContainsKey(VarietyIndexDE[Varieties[i]]))
                {
                    MissingBalanceStr = MissingBalanceStr + " " + VarietyIndexDE[Varieties[i]];
                    MissingBalanceStr = MissingBalanceStr + " " + MissingBalance[VarietyIndexDE[Varieties[i]]].ToString();
                }
                else
                {
                    MissingBalanceStr = MissingBalanceStr + " " + VarietyIndexDE[Varieties[i]]; 
                    MissingBalanceStr = MissingBalanceStr + " 0";
                }
            }
            MissingBalanceStr = MissingBalanceStr + ";";
            return MissingBalanceStr;
        }
        /// <summary>
        /// Writes one entry for each index from 5 to `maxcycle`; nothing is written between the
        /// name and ";" when `maxcycle` is below 5. `(maxcycle - 4)/2` is integer division, so
        /// `maxcycle` 8 gives 1/e² ≈ 0.1353 for every index 5 through 8. The text goes through
        /// `ComaToDot` before it is appended.
        /// </summary>
        internal string ExponentialIndexesToString(int maxcycle)
        {
            string ExponentialIndexesStr = "param ExponentialIndexes := ";
            for (int i = 5; i <= maxcycle; i++)
            {
                ExponentialIndexesStr = ExponentialIndexesStr +i+" "+ ComaToDot((1 / (Math.Exp((maxcycle - 4)/2))).ToString()) + " ";
            }
            ExponentialIndexesStr = ExponentialIndexesStr + ";";
            return ExponentialIndexesStr;
        }
        /// <summary>
        /// Writes one slice per generation from 0 through `MaxGeneration` inclusive. Each slice has
        /// columns for facilities 1 to `Facilities.Count` and a row per encoded variety. A cell
        /// holds `Item2` of the setting keyed by (variety, facility, generation), or
        /// `RegularCycleMode` when absent. Example: 2 facilities and generation 0 give " [*,*,0]: 1
        /// 2:= " followed by the rows.
        /// </summary>
        internal string CycleToString(Dictionary<Tuple<int, int, int>, Tuple<int,int,int,int,int,int,int>> Settings, int nv)
        {
            string cycleStr = "param Cycle:= ";
            string Facz = string.Join(" ", CreateRange(1, Facilities.Count).Select(x => x.ToString()).ToArray());
            for (int i = 0; i <= MaxGeneration; i++)
            {
                cycleStr = cycleStr + " [*,*," + i + "]: ";
                cycleStr = cycleStr + Facz + ":= ";
                for (int x = 0; x < nv; x++)
                {


                    cycleStr = cycleStr + " " + VarietyIndexDE[Varieties[x]];
                    for (int j = 0; j < Facilities.Count; j++)
                    {
                        if (Settings.ContainsKey(new Tuple<int, int,int>(VarietyIndexDE[Varieties[x]],j+1,i)))
                        {
                            cycleStr = cycleStr + " " + Settings[new Tuple<int, int, int>(VarietyIndexDE[Varieties[x]], j + 1, i)].Item2;
                        }
                        else
                        {
                            cycleStr = cycleStr + " " + RegularCycleMode;
                        }
                    }

                }
            }
            cycleStr = cycleStr + ";";

            return cycleStr;
        }
    }
}
