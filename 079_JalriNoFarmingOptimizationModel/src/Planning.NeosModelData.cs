/*
 * Serializes the planning data dictionaries into AMPL-style `param` text tables and splices that
 * text, a solver choice and `let` commands into a model document for NEOS. SetNeosIndexes must run
 * first. It fills VarietyIndexDE and FacilityIndexDE, and the table writers use them to turn raw
 * ids into 1-based positions. The per-parameter writers each return a self-contained `param ... ;`
 * string. InsertDataToModel then places those strings after the model's data marker.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using MoreLinq;

namespace JalriNo.Farming.OptimizationModel
{
    public partial class Planning
    {
		/// <summary>
		/// Writes one `[*,*,c]` slice per generation c from 0 to MaxGeneration inclusive, with a
		/// row per variety and a column per facility position. Each cell is Settings.Item5 for key
		/// (variety index, m+1, c), or MaxCycleMode when that key is absent. Keys use m+1, which
		/// matches FacilityIndexDE because SetNeosIndexes assigns Facilities[fac] the index fac+1.
		/// </summary>
		internal string MaxCycleToString(Dictionary<Tuple<int,int,int>,Tuple<int,int,int,int,int,int,int>> Settings, int nv){
			string Value = "param MaxCycle:= ";
			string Months = String.Join(" ", CreateRange (1, Facilities.Count).Select (x => x.ToString ()).ToArray ());
			for(int c=0;c<=MaxGeneration;c++){
				Value += " [*,*," + c + "]: ";
				Value += Months + ":= ";
				for(int v=0;v<nv;v++){
					Value += " " + VarietyIndexDE [Varieties [v]];
					for(int m=0;m<Facilities.Count;m++){
						if (Settings.ContainsKey (new Tuple<int,int,int> (VarietyIndexDE [Varieties [v]], m + 1, c)))
							Value += " " + Settings [new Tuple<int,int,int> (VarietyIndexDE [Varieties [v]], m + 1, c)].Item5;
						else
							Value += " " + MaxCycleMode;
					}
				}
			}
			Value = Value + ";";
			return Value;
		}

		/// <summary>
		/// Same layout as MaxCycleToString, but each cell holds Item4 of the settings tuple,
		/// falling back to RegularRotationMode.
		/// </summary>
		internal string RotationToString(Dictionary<Tuple<int,int,int>,Tuple<int,int,int,int,int,int,int>> Settings, int nv){
			string Value = "param Rotation:= ";
			string Months = String.Join(" ", CreateRange (1, Facilities.Count).Select (x => x.ToString ()).ToArray ());
			for(int c=0;c<=MaxGeneration;c++){
				Value += " [*,*," + c + "]: ";
				Value += Months + ":= ";
				for(int v=0;v<nv;v++){
					Value += " " + VarietyIndexDE [Varieties [v]];
					for(int m=0;m<Facilities.Count;m++){
						if (Settings.ContainsKey (new Tuple<int,int,int> (VarietyIndexDE [Varieties [v]], m + 1, c)))
							Value += " " + Settings [new Tuple<int,int,int> (VarietyIndexDE [Varieties [v]], m + 1, c)].Item4;
						else
							Value += " " + RegularRotationMode;
					}
				}
			}
			Value = Value + ";";
			return Value;
		}

		/// <summary>
		/// Same layout again, reading Item6 and falling back to MaxRotationMode.
		/// </summary>
		internal string MaxRotationToString(Dictionary<Tuple<int,int,int>,Tuple<int,int,int,int,int,int,int>> Settings, int nv){
			string Value = "param MaxRotation:= ";
			string Months = String.Join(" ", CreateRange (1, Facilities.Count).Select (x => x.ToString ()).ToArray ());
			for(int c=0;c<=MaxGeneration;c++){
				Value += " [*,*," + c + "]: ";
				Value += Months + ":= ";
				for(int v=0;v<nv;v++){
					Value += " " + VarietyIndexDE [Varieties [v]];
					for(int m=0;m<Facilities.Count;m++){
						if (Settings.ContainsKey (new Tuple<int,int,int> (VarietyIndexDE [Varieties [v]], m + 1, c)))
							Value += " " + Settings [new Tuple<int,int,int> (VarietyIndexDE [Varieties [v]], m + 1, c)].Item6;
						else
							Value += " " + MaxRotationMode;
					}
				}
			}
			Value = Value + ";";
			return Value;
		}

		internal string LaboratoryToString(Dictionary<Tuple<int, int>, double> LaboratoryDictionary, int nv){
			string Value = "param Laboratory: ";
            // Week columns are the distinct week numbers found in the keys, sorted ascending. A
            // week appears only if at least one variety has data for it.
            var Weeks = LaboratoryDictionary.OrderBy(x => x.Key.Item2).Select(x => x.Key.Item2).Distinct().ToList();
			Value += String.Join(" ", Weeks.Select(x => x.ToString()).ToArray()) + " :=";
			for (int v = 0; v < nv; v++) {
				Value += " " + VarietyIndexDE [Varieties [v]];
				for (int w = 0; w < Weeks.Count; w++) {
					// Cells are rounded to int with Math.Round's default to-even rule, so 2.5 is
					// written as 2 and 3.5 as 4; missing pairs are written as 0.
					if (LaboratoryDictionary.ContainsKey (new Tuple<int, int> (VarietyIndexDE [Varieties [v]], Weeks [w])))
						Value += " " + (int)Math.Round (LaboratoryDictionary [new Tuple<int, int> (VarietyIndexDE [Varieties [v]], Weeks [w])]);
					else
						Value += " 0";
				}
			}
			Value = Value + ";";
			return Value;
		}

		internal string ProductivitiesToString (Dictionary<Tuple<int, int, int, int>, double> ProductivitiesDic, int nv){
		    string Value = "param Productivities:= ";
            // Unlike LaboratoryToString, these weeks are not sorted and keep the dictionary's
            // enumeration order. The header and the cell loop use the same list, so columns stay
            // aligned with their labels.
            var Weeks = ProductivitiesDic.Select(x => x.Key.Item2).Distinct().ToList();
		    string PWeek = String.Join(" ", Weeks.Select(x => x.ToString()).ToArray());
			for (int m = 0; m < Facilities.Count; m++) {
				for(int c=0;c<=MaxGeneration;c++){
                    // One slice per facility and generation, with the facility written as its
                    // 1-based index from FacilityIndexDE rather than its raw id.
                    Value += "[*,*," + FacilityIndexDE[Facilities[m]] + "," + c + "]: " + PWeek + ":= ";
				    for (int v = 0; v < nv; v++) {
					    Value += VarietyIndexDE [Varieties [v]] + " ";
					    for (int w = 0; w < Weeks.Count; w++) {
						    // The lookup key order is (variety index, week, facility index,
						    // generation). Missing combinations are written as 0.
						    if (ProductivitiesDic.ContainsKey (new Tuple<int, int, int, int> (VarietyIndexDE [Varieties [v]], Weeks [w], FacilityIndexDE[Facilities [m]], c)))
							    Value += ComaToDot(ProductivitiesDic[new Tuple<int, int, int, int>(VarietyIndexDE[Varieties[v]], Weeks[w], FacilityIndexDE[Facilities[m]], c)].ToString()) + " ";
						    else
							    Value += "0 ";
					    }
				    }
				}
			}
			Value = Value + ";";
			return Value;
		}

		internal string PlantingBalanceToString (Dictionary<Tuple<int,int,int,int,int>,double> PlantingBalanceDictionary, int nv){
			string Value = "param PlantingBalance:= ";
		    var Weeks = PlantingBalanceDictionary.Select(x => x.Key.Item2).Distinct().ToList();
		    string PWeek = String.Join(" ", Weeks.Select(x => x.ToString()).ToArray());
            for (int m = 0; m < Facilities.Count; m++){
				for(int c=0;c<=MaxGeneration;c++){
					// The fifth dimension s always takes the values 0, 1 and 2, so each facility
					// and generation produces three slices.
					for(int s=0;s<3;s++){
                        Value += "[*,*," + FacilityIndexDE[Facilities[m]] + "," + c + "," + s + "]: " + PWeek + ":= ";
						for (int v = 0; v < nv; v++) {
							Value += VarietyIndexDE [Varieties [v]] + " ";
							for (int w = 0; w < Weeks.Count; w++) {
								if (PlantingBalanceDictionary.ContainsKey (new Tuple<int, int, int, int, int> (VarietyIndexDE [Varieties [v]], Weeks [w], FacilityIndexDE[Facilities [m]], c, s)))
									Value += ComaToDot(PlantingBalanceDictionary [new Tuple<int, int, int, int, int> (VarietyIndexDE [Varieties [v]], Weeks [w], FacilityIndexDE[Facilities [m]], c, s)].ToString()) + " ";
								else
									Value += "0 ";
							}
						}
					}
				}
			}
			Value = Value + ";";
			return Value;
		}

		internal string InventoryBalanceToString (Dictionary<Tuple<int,int,int,int,int>,double> InventoryBalanceDictionary, int nv){
			string Value = "param InventoryBalance:= ";
			// Unlike the other balance tables, week columns here come from CreateRange(2,
			// RegularRotation) and not from the dictionary's keys. Keys outside that range are
			// never written.
			List<int> Weeks = CreateRange (2, RegularRotation);
			string PWeek = String.Join(" ", Weeks.Select(x => x.ToString()).ToArray());
			for (int m = 0; m < Facilities.Count; m++){
				for(int c=0;c<=MaxGeneration;c++){
					for(int s=0;s<3;s++){
                        Value += "[*,*," + FacilityIndexDE[Facilities[m]] + "," + c + "," + s + "]: " + PWeek + ":= ";
						for (int v = 0; v < nv; v++) {
							Value += VarietyIndexDE [Varieties [v]] + " ";
							for (int w = 0; w < Weeks.Count; w++) {
								if (InventoryBalanceDictionary.ContainsKey (new Tuple<int, int, int, int, int> (VarietyIndexDE [Varieties [v]], Weeks [w], FacilityIndexDE[Facilities [m]], c, s)))
									Value += ComaToDot(InventoryBalanceDictionary [new Tuple<int, int, int, int, int> (VarietyIndexDE [Varieties [v]], Weeks [w], FacilityIndexDE[Facilities [m]], c, s)].ToString()) + " ";
								else
									Value += "0 ";
							}
						}
					}
				}
			}
			Value = Value + ";";
			return Value;
		}

		/// <summary>
		/// Works on raw ids passed by the caller, not on the Neos index maps. Facility and batch
		/// values go straight into the slice labels.
		/// </summary>
		internal string PlantingBatchsToString (Dictionary<Tuple<int, int>, List<FlowerItemTransactionExplicit>> Planting, List<int> Weeks, List<int> Varieties, List<int> Facilities, List<int> Batchs){
			string Value = "param Planting:= ";
            var PWeek = String.Join(" ", Weeks.Select(x => x.ToString()).ToArray());
			for (int m = 0; m < Facilities.Count; m++) {
				for (int c = 0; c < Batchs.Count; c++) {
                    Value += "[*,*," + Facilities[m] + "," + Batchs[c] + "]: " + PWeek + ":= ";
				    for (int v = 0; v < Varieties.Count; v++) {
					    Value += Varieties [v] + " ";
					    for (int w = 0; w < Weeks.Count; w++) {
						    if (Planting.ContainsKey (new Tuple<int, int> (Varieties [v], Batchs [c]))) {
							    // Sums the Quantity of every transaction under this (variety,
							    // batch) key that matches the facility and week and has Report
							    // equal to "Planting". With no matches, Sum over the empty list
							    // gives 0.
							    var record = Planting [new Tuple<int, int> (Varieties [v], Batchs [c])].Where (x => x.FacilityId == Facilities [m] && x.TransactionWeek == Weeks [w] && x.Report == "Planting").ToList();
							    if (record != null)
								    Value += ComaToDot (record.Sum (x => x.Quantity).ToString ()) + " ";
							    else
								    Value += "0 ";
						    } else
							    Value += "0 ";
					    }
				    }
				}
			}
			Value = Value + ";";
			return Value;
		}

		internal string LastPlantingPlanToString (Dictionary<Tuple<int,int,int,int>,double> LastPlantingPlanDic){
			string Value = "param LastPlantingPlan:= ";
            // Weeks run from StartTime up to the largest week in the keys. On an empty dictionary,
            // LINQ's Max throws InvalidOperationException.
            var Weeks = CreateRange(StartTime, LastPlantingPlanDic.Max(x => x.Key.Item2));
            var PWeek = String.Join(" ", Weeks.Select(x => x.ToString()).ToArray());
            // The generation bound is the largest value in GenerationsDic, not MaxGeneration as in
            // the other writers.
            var Cycles = GenerationsDic.Select(x => x.Value).Max();

			for (int m = 0; m < Facilities.Count; m++){
				for (int c = 0; c <= Cycles; c++) {
                    Value += "[*,*," + FacilityIndexDE[Facilities[m]] + "," + c + "]: " + PWeek + ":= ";
				    for (int v = 0; v < Varieties.Count; v++) {
					    Value += VarietyIndexDE[Varieties[v]] + " ";
					    for (int w = 0; w < Weeks.Count; w++) {
						    if (LastPlantingPlanDic.ContainsKey(new Tuple<int, int, int, int>(VarietyIndexDE[Varieties[v]], Weeks[w], FacilityIndexDE[Facilities[m]], c)))
							    Value += ComaToDot(LastPlantingPlanDic[new Tuple<int, int, int, int>(VarietyIndexDE[Varieties[v]], Weeks[w], FacilityIndexDE[Facilities[m]], c)].ToString()) + " ";
						    else
							    Value += "0 ";
					    }
				    }
				}
			}
			Value = Value + ";";
			return Value;
		}

		internal string GenerationsToString (Dictionary<Tuple<int,int>,int> GensDic){
			string Value = "param Generations:= ";
			for(int m=0;m<Facilities.Count;m++){
				for(int v=0;v<Varieties.Count;v++){
					Value += "";
				}
			}
			return Value;
		}

		/// <summary>
		/// Replaces every comma with a dot, so a double formatted under a comma-decimal culture,
		/// such as "1,5", becomes "1.5" for the model text. Other characters are copied unchanged.
		/// </summary>
		internal string ComaToDot (string ComaValue){
			string Value = "";
			for(int i=0;i<ComaValue.Length;i++){
				if(ComaValue.Substring(i,1) == ","){
					Value += ".";
				}else{
					Value += ComaValue.Substring(i,1);
				}
			}
			return Value;
		}

		internal string InsertDataToModel (string Model, string Indexes, string Orders, string Productivities, string InventoryBalance, string PlantingBalance, string Laboratory, string LastPlantingPlan, string Densities, string Areas, string GensByVariety, string Cycle, string MaxCycle, string Rotation, string MaxRotation, string MissingBalance, string ExponentialIndexes) {
			int index = 0;
			// Scans character by character for the first data marker. If the marker is absent,
			// Substring throws ArgumentOutOfRangeException once fewer than 15 characters remain.
			while (Model.Substring (index, 15) != "<data><![CDATA[") 
				index++;
			// All sections go directly after the marker, separated by spaces. PlantingBalance is
			// written before InventoryBalance, which is the reverse of their parameter order.
			Model = Model.Substring (0, index + 15) + " " + Indexes + " " + Orders + " " + Productivities + " " + PlantingBalance + " " + InventoryBalance + " " + Laboratory + " " + LastPlantingPlan + " " + Densities + " " + Areas + " " + GensByVariety + " " + Cycle + " " + MaxCycle + " " + Rotation + " " + MaxRotation + " " + MissingBalance + " " + ExponentialIndexes + " " + Model.Substring (index + 15);
			return Model;
		}

		internal string InsertSolverToModel (string Model, string Solver) {
			int StartPosition = 0;
			// Finds the first opening solver tag. The closing-tag search then starts one character
			// later, so it can only match a closing tag after the opening one.
			while (Model.Substring (StartPosition, 8) != "<solver>") 
				StartPosition++;
			int FinalPosition = StartPosition + 1;
			while (Model.Substring (FinalPosition, 9) != "</solver>") 
				FinalPosition++;
			// Replaces everything between the tags, e.g. "<solver>a</solver>" with Solver "b"
			// becomes "<solver>b</solver>".
			Model = Model.Substring (0, StartPosition + 8) +  Solver + Model.Substring (FinalPosition);
			return Model;
		}

		internal string SetVarietyToModel (string Model, string Variety) {
			int index = 0;
			while (Model.Substring (index, 19) != "<commands><![CDATA[") 
				index++;
			// Inserts the command right after the commands marker. If SetBatchToModel is called
			// afterwards, its line lands in front of this one, so the insertion order decides the
			// command order.
			Model = Model.Substring (0, index + 19) + "let v :=" + Variety + ";" + Model.Substring(index + 19);
			return Model;
		}

		internal string SetBatchToModel (string Model, string Batch) {
			int index = 0;
			while (Model.Substring (index, 19) != "<commands><![CDATA[") 
				index++;
			// Same insertion as SetVarietyToModel, writing `let batch :=` followed by the given
			// text.
			Model = Model.Substring (0, index + 19) + "let batch :=" + Batch + ";" + Model.Substring(index + 19);
			return Model;
		}

		/// <summary>
		/// Shorter form of InsertDataToModel that inserts only indexes, orders and productivities
		/// after the first data marker.
		/// </summary>
		internal string InsertDataToModel1 (string Model, string Indexes, string Orders, string Productivities) {
			int index = 0;
			while (Model.Substring (index, 15) != "<data><![CDATA[") 
				index++;
			Model = Model.Substring (0, index + 15) + " " + Indexes + " " + Orders + " " + Productivities + " " + Model.Substring(index + 15);
			return Model;
		}
			
		/// <summary>
		/// Builds paired lookups. The ED maps take a 1-based position (or week offset) to the raw
		/// value, and the DE maps take the raw value back. The maps are built in locals and
		/// assigned to the fields only at the end, so a failing Add leaves the previous fields in
		/// place.
		/// </summary>
		internal void SetNeosIndexes () {
			Dictionary<int, int> FacilityIndexED = new Dictionary<int, int> ();
			Dictionary<int, int> FacilityIndexDE = new Dictionary<int, int> ();
			Dictionary<int, int> VarietyIndexED = new Dictionary<int, int> ();
			Dictionary<int, int> VarietyIndexDE = new Dictionary<int, int> ();
			Dictionary<int, int> WeekIndexED = new Dictionary<int, int>();
			Dictionary<int, int> WeekIndexDE = new Dictionary<int, int>();

			for (int fac = 0; fac < Facilities.Count; fac++) {
				// Dictionary.Add throws ArgumentException if Facilities holds the same id twice;
				// the same holds for Varieties below.
				FacilityIndexED.Add (fac + 1, Facilities[fac]);
				FacilityIndexDE.Add(Facilities[fac],fac+1);
			}
			for (int var = 0; var < Varieties.Count; var++) {
				VarietyIndexED.Add (var + 1, Varieties [var]);
				VarietyIndexDE.Add (Varieties [var], var + 1);
			}
			// Week offsets run from 0 to EndTime inclusive, each converted through OperateWeeks
			// from MinWeekPlanting. If two offsets give the same week, the reverse map's Add
			// throws.
			for (int wek = 0; wek <= EndTime; wek++) {
				WeekIndexED.Add (wek, OperateWeeks(MinWeekPlanting, wek, false));
				WeekIndexDE.Add (OperateWeeks(MinWeekPlanting, wek, false), wek);
			}
			this.FacilityIndexED = FacilityIndexED;
			this.FacilityIndexDE = FacilityIndexDE;
			this.VarietyIndexED = VarietyIndexED;
			this.VarietyIndexDE = VarietyIndexDE;
			this.WeekIndexED = WeekIndexED;
			this.WeekIndexDE = WeekIndexDE;
		}
	}
}
