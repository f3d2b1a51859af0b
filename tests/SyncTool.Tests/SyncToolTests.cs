/*
 * Tests the sync tool's ProcessingManager, MainViewModel, CustomResourceManager and Summary,
 * mostly by calling non-public members through reflection. LinkResults turns a result's input
 * fields into MappedItem rows for mapped table fields, splitting repeats and value collections
 * into separate grid results. Marker files in Success and Failed folders under the work folder
 * track processing attempts, and task and result files encrypted with a password read back only
 * with that password. Each test gets its own temporary work folder, deleted on Dispose.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Security;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Interfaces.Results;
using DalnoFen.Models;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using DalnoFen.Models.Result;
using DalnoFen.Portal;
using DalnoFen.Types;
using PellaNia.SyncTool;
using PellaNia.SyncTool.CustomResources;
using PellaNia.SyncTool.MappingObjects;
using Xunit;

namespace SyncTool.Tests
{
	public class SyncToolTests : IDisposable
	{
		/// <summary>
		/// xUnit creates a new instance per test, so every test runs in a fresh, empty folder.
		/// </summary>
		private readonly string _workFolder = Directory.CreateTempSubdirectory("synctool").FullName;

		public void Dispose() => Directory.Delete(_workFolder, true);

		// The window's view model without its start-up (settings, portal sign-in): only the work
		// folder and the encryption settings the processing reads.
		private MainViewModel ViewModel(SecureString encryptionPassword = null)
		{
			// GetUninitializedObject skips the constructor, so no settings are loaded and no
			// sign-in runs; only the fields set below hold values, and every other field is null
			// or default.
			var viewModel = (MainViewModel)RuntimeHelpers.GetUninitializedObject(typeof(MainViewModel));
			SetField(viewModel, "_workFolder", _workFolder);
			if (encryptionPassword != null)
			{
				// Both the flag and the password are set, so the processing encrypts and decrypts
				// files.
				SetField(viewModel, "_encryptData", true);
				SetField(viewModel, "_encryptionPassword", encryptionPassword);
			}
			return viewModel;
		}

		private static void SetField(object target, string name, object value) =>
			target.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(target, value);

		/// <summary>
		/// Finds an instance or static non-public method by name; exceptions thrown inside arrive
		/// wrapped in TargetInvocationException, and a null manager works for static methods.
		/// </summary>
		private static object Call(ProcessingManager manager, string method, params object[] args) =>
			typeof(ProcessingManager).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static).Invoke(manager, args);

		/// <summary>
		/// Passes no extra map items, no relations, result id "result-1", 0 and false; only inputs,
		/// map items and the grid result list vary between tests, and the call adds grid results to
		/// that list.
		/// </summary>
		private static List<MappedItem> LinkResults(List<IInputControl> inputFields, List<IMapItem> mapItems, List<MappedResult> gridResults) =>
			(List<MappedItem>)Call(new ProcessingManager(), "LinkResults", inputFields, mapItems, gridResults, new List<IMapItem>(), new List<IRelation>(), "result-1", 0, false);

		private static InputControl Field(string name, ResultDataTypeEnum dataType, params string[] contents)
		{
			var field = new InputControl { InputName = name, DataType = dataType };
			foreach (var content in contents)
				field.Values.Add(new ResultValue { Content = content });
			return field;
		}

		private static SecureString Password(string text)
		{
			var password = new SecureString();
			foreach (var c in text)
				password.AppendChar(c);
			return password;
		}

		[Fact]
		public void ResultInputFieldIsLinkedToItsMappedTableField()
		{
			// Both entries target table "Person", but only the one with SourceName "Name" matches
			// the input, so "Anna" goes to "PersonName" and not to "Name".
			var mapItems = new List<IMapItem> { new MapItem { Field = "PersonName", SourceName = "Name", Table = "Person" }, new MapItem { Field = "Name", SourceName = "Nickname", Table = "Person" } };

			var linked = LinkResults(new List<IInputControl> { Field("Name", ResultDataTypeEnum.String, "Anna") }, mapItems, new List<MappedResult>());

			var item = Assert.Single(linked, i => i.Value == "Anna");
			Assert.Equal("PersonName", item.Field);
			Assert.Equal("Person", item.Table);
		}

		[Fact]
		public void GpsValuePartsAreWrittenInvariantForEachMappedValueProperty()
		{
			// Both entries read parts of one GPS field by ValueProperty; "longitude" is lowercase
			// while the JSON key is "Longitude", so the property match ignores case.
			var mapItems = new List<IMapItem>
			{
				new MapItem { Field = "Lat", SourceName = "Place", Table = "Visit", ValueProperty = "Latitude" },
				new MapItem { Field = "Lon", SourceName = "Place", Table = "Visit", ValueProperty = "longitude" },
			};

			var linked = LinkResults(new List<IInputControl> { Field("Place", ResultDataTypeEnum.Gps, "{\"Latitude\":47.5,\"Longitude\":8.25}") }, mapItems, new List<MappedResult>());

			// The parts come out as "47.5" and "8.25" with a dot as decimal separator.
			Assert.Contains(linked, i => i.ValueProperty == "Latitude" && i.Value == "47.5");
			Assert.Contains(linked, i => i.ValueProperty == "longitude" && i.Value == "8.25");
		}

		[Fact]
		public void EachFilledRepeatValueBecomesItsOwnNumberedGridResult()
		{
			var mapItems = new List<IMapItem> { new MapItem { Field = "PartName", SourceName = "Part", Table = "Parts" } };
			var gridResults = new List<MappedResult>();

			// The empty middle value is skipped: "Bolt" and "Nut" become two grid results, and the
			// second is named "Part_2", so numbering follows the filled values and not the
			// position of "Nut" among all three.
			LinkResults(new List<IInputControl> { Field("Part", ResultDataTypeEnum.StringCollection, "Bolt", "", "Nut") }, mapItems, gridResults);

			Assert.Equal(2, gridResults.Count);
			Assert.Equal(new[] { "Bolt", "Nut" }, gridResults.Select(r => r.MappedItems.First(i => i.Field == "PartName").Value));
			Assert.Equal("Part_2", gridResults[1].MappedItems.First().SourceName);
		}

		[Fact]
		public void EachPictureOfAFieldIsLinkedWithItsOwnContent()
		{
			var mapItems = new List<IMapItem>
			{
				new MapItem { Field = "Photo", SourceName = "Photos", Table = "Pictures", ValueProperty = "Content" },
				new MapItem { Field = "Caption", SourceName = "Photos", Table = "Pictures", ValueProperty = "Description" },
			};
			var photos = Field("Photos", ResultDataTypeEnum.Base64Binary, "AAA=", "BBB=");
			// Only the first picture has CustomData, a JSON object without a description, which
			// the Caption entry takes as it stands.
			photos.Values.First().CustomData = "{\"Author\":\"Anna\"}";

			var linked = LinkResults(new List<IInputControl> { photos }, mapItems, new List<MappedResult>());

			// One Photo row per picture, each with its own content; rows with a null value are
			// left out of the comparison.
			Assert.Equal(new[] { "AAA=", "BBB=" }, linked.Where(i => i.Field == "Photo" && i.Value != null).Select(i => i.Value));
			// Custom data without a description is taken as it is.
			Assert.Equal("{\"Author\":\"Anna\"}", linked.First(i => i.Field == "Caption").Value);
		}

		[Fact]
		public void RepeatResultIsLinkedOnceForEachOfItsItems()
		{
			var mapItems = new List<IMapItem> { new MapItem { Field = "PartName", SourceName = "Part", Table = "Parts" } };
			var gridResults = new List<MappedResult>();
			// A repeat's result carries its entries as Items, under the data type its control reports.
			var repeat = new InputControl { InputName = "Parts", DataType = new FormControl(FormControlType.Repeat).ResultDataType };
			foreach (var part in new[] { "Bolt", "Nut" })
				repeat.Items.Add(new Item { InputFields = { Field("Part", ResultDataTypeEnum.String, part) } });

			LinkResults(new List<IInputControl> { repeat }, mapItems, gridResults);

			Assert.Equal(new[] { "Bolt", "Nut" }, gridResults.Select(r => r.MappedItems.First(i => i.Field == "PartName").Value));
		}

		[Fact]
		public void ResultThatCannotBeLinkedFailsInsteadOfLinkingEmpty()
		{
			var mapItems = new List<IMapItem> { new MapItem { Field = "PersonName", SourceName = "Name", Table = "Person" } };
			// A calculation value without a target cannot be linked.
			var inputs = new List<IInputControl> { Field("Name", ResultDataTypeEnum.String, "Anna"), Field("Total", ResultDataTypeEnum.Calculation, "12") };

			var error = Assert.Throws<TargetInvocationException>(() => LinkResults(inputs, mapItems, new List<MappedResult>()));
			Assert.IsType<NullReferenceException>(error.InnerException);
		}

		[Fact]
		public void SignatureWithoutPointsIsSentWithItsImage()
		{
			var taskData = new TaskData();
			// Two entries named "Unterschrift": the first only declares the SignatureImage type,
			// the second carries the image value under IndexName "SignatureArray"; no points are
			// given.
			taskData.TaskDataEntries.Add(new PellaNia.SyncTool.TaskProperty { Name = "Unterschrift", SqlDataType = typeof(SignatureImage) });
			taskData.TaskDataEntries.Add(new PellaNia.SyncTool.TaskProperty { Name = "Unterschrift", IndexName = "SignatureArray", Value = "iVBORw0=" });
			var mapping = new Mapping { AppName = "Inspection", TaskMapping = new TaskMapping { Table = "Jobs" } };

			// The task's first data value is JSON that must deserialize to a SignatureImage whose
			// Image is the value given above.
			var task = (DalnoFen.Models.Tasks.Task)Call(new ProcessingManager(), "CreateTask", taskData, mapping, Guid.NewGuid(), null);

			Assert.Equal("iVBORw0=", Newtonsoft.Json.JsonConvert.DeserializeObject<SignatureImage>(task.Data.First().Value).Image);
		}

		[Fact]
		public void ResultWithoutSuccessMarkerIsUnprocessedAndGetsATryMarker()
		{
			var manager = new ProcessingManager(ViewModel());
			var id = Guid.NewGuid();

			// With no Success file the result counts as unprocessed, and the check writes
			// "<id>.try1" into a Failed folder the test never created.
			Assert.True((bool)Call(manager, "IsUnprocessedResult", id, true));
			Assert.True(File.Exists(Path.Combine(_workFolder, "Failed", id + ".try1")));
		}

		[Fact]
		public void ResultWithSuccessMarkerIsProcessedAndLosesItsFailedMarkers()
		{
			var manager = new ProcessingManager(ViewModel());
			var id = Guid.NewGuid();
			Directory.CreateDirectory(Path.Combine(_workFolder, "Success"));
			Directory.CreateDirectory(Path.Combine(_workFolder, "Failed"));
			File.WriteAllText(Path.Combine(_workFolder, "Success", id.ToString()), "");
			// A Success file named after the id marks the result processed; the check then deletes
			// the id's try marker from Failed.
			File.WriteAllText(Path.Combine(_workFolder, "Failed", id + ".try3"), "");

			Assert.False((bool)Call(manager, "IsUnprocessedResult", id, true));
			Assert.Empty(Directory.GetFiles(Path.Combine(_workFolder, "Failed")));
		}

		[Fact]
		public void FailedResultIsGivenUpAfterTheTenthTry()
		{
			var manager = new ProcessingManager(ViewModel());
			var id = Guid.NewGuid().ToString();
			Directory.CreateDirectory(Path.Combine(_workFolder, "Failed"));
			// Trace: the first call turns ".try9" into ".try10", the second goes past ten and
			// renames it to ".failed"; "other.try10" belongs to another id and stays.
			File.WriteAllText(Path.Combine(_workFolder, "Failed", id + ".try9"), "");
			File.WriteAllText(Path.Combine(_workFolder, "Failed", "other.try10"), "");

			Call(manager, "IncreaseFailedResultIdFileNumber", id);
			Assert.True(File.Exists(Path.Combine(_workFolder, "Failed", id + ".try10")));
			Call(manager, "IncreaseFailedResultIdFileNumber", id);
			Assert.True(File.Exists(Path.Combine(_workFolder, "Failed", id + ".failed")));
			Assert.True(File.Exists(Path.Combine(_workFolder, "Failed", "other.try10")));
		}

		[Fact]
		public void SafeFileNameDropsCharactersNotAllowedInFileNames()
		{
			// The input mixes "/" with every invalid file-name character; all are removed, leaving
			// "AppName_.json".
			var name = "App/Name_" + string.Join("", Path.GetInvalidFileNameChars()) + ".json";

			Assert.Equal("AppName_.json", Call(null, "GetSafeFilename", name));
		}

		[Fact]
		public void TaskFileIsWrittenEncryptedAndReadsBackOnlyWithItsPassword()
		{
			var manager = new ProcessingManager(ViewModel(Password("secret")));
			var task = new DalnoFen.Models.Tasks.Task { Name = "Inspect pump", ReferenceId = Guid.NewGuid() };

			// Writes one file per task into a Tasks subfolder with the extension ".pris".
			Call(manager, "SaveTasksToFiles", new List<DalnoFen.Models.Tasks.Task> { task }, false);

			var file = Assert.Single(Directory.GetFiles(Path.Combine(_workFolder, "Tasks")));
			Assert.Equal(".pris", Path.GetExtension(file));
			var content = File.ReadAllText(file);
			// The task name must not appear in the file text; the right password restores
			// ReferenceId and Name, and the wrong one makes FromJson return null.
			Assert.DoesNotContain("Inspect pump", content);
			var readBack = new DalnoFen.Models.Tasks.Task().FromJson(EncryptionHelper.Decrypt(content, Password("secret")));
			Assert.Equal(task.ReferenceId, readBack.ReferenceId);
			Assert.Equal("Inspect pump", readBack.Name);
			Assert.Null(new DalnoFen.Models.Tasks.Task().FromJson(EncryptionHelper.Decrypt(content, Password("wrong"))));
		}

		[Fact]
		public void EncryptedResultFileIsReadOnlyWithItsPassword()
		{
			var viewModel = ViewModel(Password("secret"));
			SetField(viewModel, "_logFileName", "test.log");
			var manager = new ProcessingManager(viewModel);
			// An empty mapping list lets the first run get past decryption and stop at "No mapping
			// found".
			SetField(manager, "_localMappings", new List<Mapping>());
			// ResultsFolder lies under the work folder set by ViewModel.
			var file = Path.Combine(viewModel.ResultsFolder, "result.pris");
			File.WriteAllText(file, EncryptionHelper.Encrypt(new Result { AppName = "Pump check", Id = Guid.NewGuid() }.ToJson(), Password("secret")));

			((System.Threading.Tasks.Task)Call(manager, "ProcessResultsInFileAsync", file)).Wait();
			// Changing the password between the two runs makes the second run fail to deserialize;
			// both outcomes go to Logs/test.log.
			SetField(viewModel, "_encryptionPassword", Password("wrong"));
			((System.Threading.Tasks.Task)Call(manager, "ProcessResultsInFileAsync", file)).Wait();

			var log = File.ReadAllText(Path.Combine(_workFolder, "Logs", "test.log"));
			Assert.Contains("No mapping found for result from IxtaTo 'Pump check'", log);
			Assert.Contains("Result file 'result.pris' was not deserialized! (Wrong encryption password?)", log);
		}

		[Fact]
		public void CommandLineOptionsSetTheSyncSettings()
		{
			var viewModel = ViewModel();
			var folder = Directory.CreateTempSubdirectory("synctool-cmd").FullName;
			try
			{
				// The arguments use "-", "/" and no prefix; "1" and "true" both turn flags on,
				// "debug" maps to LogLevelEnum.Debug, and "x" for checkperiod leaves CheckPeriod
				// at 10.
				typeof(MainViewModel).GetMethod("HandleArguments", BindingFlags.NonPublic | BindingFlags.Instance)
					.Invoke(viewModel, new object[] { new[] { "-syncwithdatabase=1", "/checkperiod=x", "/workfolder=" + folder, "/worklocally=true", "loglevel=debug", "/password=secret" } });

				Assert.Equal(folder, viewModel.WorkFolder);
				Assert.True(viewModel.SyncWithDatabase);
				Assert.True(viewModel.WorkLocally);
				Assert.Equal(10, viewModel.CheckPeriod);
				Assert.Equal(LogLevelEnum.Debug, viewModel.LogLevel);
				// The password is stored only once all its characters are in.
				Assert.Equal("secret", new System.Net.NetworkCredential(string.Empty, EncryptionHelper.DecryptPassword(PellaNia.SyncTool.Properties.Settings.Default.CCPwd)).Password);
			}
			finally
			{
				Directory.Delete(folder, true);
			}
		}

		[Fact]
		public void ResultMappingFilterCountsOnlyExpressionsThatHold()
		{
			// Trace: "Done" EQUALS "done" holds when case is ignored (1); 12 GREATER 9 holds (2);
			// the case-sensitive compare fails; "Missing" has no field, so NOTEQUALS "" does not
			// count; total 2.
			var fields = new List<IInputControl> { Field("Status", ResultDataTypeEnum.String, "Done"), Field("Count", ResultDataTypeEnum.Double, "12") };
			var expressions = new List<DalnoFen.Interfaces.BriteNex.ICondition>
			{
				new Condition { Source = "Status", Operator = OperatorTypeEnum.EQUALS, Value = "done" },
				new Condition { Source = "Count", Operator = OperatorTypeEnum.GREATER, Value = "9" },
				new Condition { Source = "Status", Operator = OperatorTypeEnum.EQUALS, Value = "done", CaseSensitive = true },
				new Condition { Source = "Missing", Operator = OperatorTypeEnum.NOTEQUALS, Value = "" },
			};

			Assert.Equal(2, CustomResourceManager.TestExpression(expressions, fields));
		}

		[Fact]
		public void SummaryWarnsWhenResultsFailed()
		{
			// 3 successful plus 2 unsuccessful gives "5 result(s)" in the second line;
			// ErrorsOccured marks the heading and adds the last warning line.
			var summary = new Summary { SuccessfulProcessedResultCount = 3, UnsuccessfulProcessedResultCount = 2, ErrorsOccured = true };

			var lines = summary.GetSummary().Split(Environment.NewLine);

			Assert.Equal("Synchronization run summary (errors occured):", lines[0]);
			Assert.EndsWith("Warning: 5 result(s) processed: 3 successful, 2 not successful", lines[1]);
			Assert.EndsWith("Warning: Errors occured", lines.Last());
		}
	}
}
