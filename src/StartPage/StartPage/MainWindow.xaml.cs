/*
 * Reads the language setting from a per-user Config.ini under the roaming application data folder.
 * It exposes two display strings that switch to simplified Chinese when that setting matches
 * case-insensitively, and to English otherwise.
 */
using System;
using System.IO;
using System.Windows;
using Zenvitor.StartPage;

namespace StartPage;

public partial class MainWindow : Window
{
	private Ini ini = new Ini(Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Zenvitor", "PriveVel"), "Config.ini"));

	private string SetLanguage = "English";

	public string StartPageNote
	{
		get
		{
			if (SetLanguage.ToUpper() == "ChineseSimplified".ToUpper())
			{
				return "美好记录者";
			}
			return "Ultimate Screen Recorder";
		}
	}

	public string StartPageCopyRight
	{
		get
		{
			if (SetLanguage.ToUpper() == "ChineseSimplified".ToUpper())
			{
				return "Copyright ©️ 2025 Northwind Studio Inc.  版权所有";
			}
			return "Copyright ©️ 2025 Northwind Studio Inc.  All rights reserved";
		}
	}

	public MainWindow()
	{
		InitializeComponent();
		SetLanguage = ini.Get("Main", "Language", "English");
		// The window binds to itself only after the language is loaded, because these properties
		// raise no change notification and later changes would not reach the bindings.
		this.DataContext = this;
	}
}
