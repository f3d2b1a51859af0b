/*
 * Lists the kinds of form control, written to JSON by member name through StringEnumConverter;
 * None is first, value 0, so it is what an unset field holds.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DalnoFen.Types
{
	/// <summary>
	/// Serialized by name; append new members, never rename them.
	/// </summary>
	[JsonConverter(typeof(StringEnumConverter))]
	public enum FormControlType
	{
		None,
		Button,
		Camera,
		Checkbox,
		DateTime,
		Drawing,
		Document,
		Gps,
		Group,
		Image,
		Options,
		RadioButton,
		RatingScale,
		Repeat,
		SendData,
		Signature,
		StarRating,
		Text,
		Textbox,
		Barcode,
		Separator,
		Formula,
		Audio,
		Location,
		DataSet,
		AutoComplete,
		Slider,
		File,
		BarcodeGenerator,
		VisualResponse
    }
}
