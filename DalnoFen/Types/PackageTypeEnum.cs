/*
 * Flags describing what a package holds. The low three bits combine into named mixes, so
 * WorkflowApp|Recall is 5 and serializes as "WorkflowAppAndRecall". Default is 0, meaning no flag
 * set.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	[Flags]
	[JsonConverter(typeof(StringEnumConverter))]
	public enum PackageTypeEnum
	{
		WorkflowApp = 1,
		Result = 2,
		Recall = 4,
		Process = 8,
		WorkflowAppsAndResult = WorkflowApp | Result,
		WorkflowAppAndRecall = WorkflowApp | Recall,
		ResultAndRecall = Result | Recall,
		WorkflowAppAndResultAndRecall = WorkflowApp | Result | Recall,
		StatusUpdate = 16,
		AppMapping = 32,
		DataList = 64,
		UserResources = 128,
	    ColorScheme = 256,
		Mappings = 512,
		Default = 0
	}
}
