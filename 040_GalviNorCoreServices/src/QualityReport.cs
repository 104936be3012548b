/*
 * Carries the data of one quality report as settable string properties plus two lists of
 * ProblemsReport and ImagesReport entries. Most properties come in label-prefixed and txt-prefixed
 * pairs with matching suffixes, such as labelCustomer and txtCustomer. The class has no logic:
 * nothing is parsed, validated or defaulted here.
 */
using System.Collections.Generic;

namespace GalviNor.Core.Services
{
    public class QualityReport
    {
        /// <summary>
        /// Every label property is a string with no default, so each stays null until a caller
        /// assigns it.
        /// </summary>
        public string labelTitle { get; set; }
        public string labelQC { get; set; }
        public string labelDate { get; set; }
        public string labelCustomer { get; set; }
        public string labelProduct { get; set; }
        public string labelVendor { get; set; }
        public string labelFarm { get; set; }
        public string labelPO { get; set; }
        public string labelPrebook { get; set; }
        public string labelNumberBoxes { get; set; }
        public string labelAWG { get; set; }
        public string labelDateAWG { get; set; }
        public string labelDateReciving { get; set; }
        public string labelBox { get; set; }
        public string labelPacking { get; set; }
        public string labelBoxesRevised { get; set; }
        public string labelSteamsRevised { get; set; }
        public string labelMainComment { get; set; }
        public string labelProblems { get; set; }
        public string labelSteamsPerBox { get; set; }
        public string labelPercentage { get; set; }
        public string labelComments { get; set; }
        public string labelNonconformingPercentage { get; set; }
        public string labelObservations { get; set; }
        public string labelPhotos { get; set; }
        public string labelProblemsNoPercentage { get; set; }
        public string labelCommentsNoPercentage { get; set; }
        /// <summary>
        /// These two Check properties are strings rather than bools, so any flag value they carry
        /// is whatever text the caller stores.
        /// </summary>
        public string CheckReportPercentage { get; set; }
        public string CheckQualifyProduct { get; set; }
        public string txtQC { get; set; }
        public string txtInstanceCode { get; set; }
        public string txtDate { get; set; }
        public string txtCustomer { get; set; }
        public string txtProduct { get; set; }
        public string txtVendor { get; set; }
        public string txtFarm { get; set; }
        public string txtPO { get; set; }
        public string txtPrebook { get; set; }
        public string txtNumberBoxes { get; set; }
        public string txtAWG { get; set; }
        public string txtDateAWG { get; set; }
        public string txtDateReciving { get; set; }
        public string txtBoxes { get; set; }
        public string txtIsPartner { get; set; }
        public string txtPacking { get; set; }
        public string txtBoxesRevised { get; set; }
        public string txtBounchesRevised { get; set; }
        public string txtMainComment { get; set; }
        /// <summary>
        /// Held as text, unlike ProblemsReport.percentage which is a nullable double;
        /// colorNonconformingPercentage below sits beside it much as color sits beside percentage
        /// there.
        /// </summary>
        public string txtNonconformingPercentage { get; set; }
        public string colorNonconformingPercentage { get; set; }
        public string txtDistributor { get; set; }
        public string txtFlowerColor { get; set; }
        public string txt4COM { get; set; }
        public string txtWFRecipe { get; set; }
        /// <summary>
        /// Neither list is initialized, so both are null until assigned and consumers must check
        /// before iterating.
        /// </summary>
        public IList<ProblemsReport> listProblems { get; set; }
        public IList<ImagesReport> listImages { get; set; }
    }

}
