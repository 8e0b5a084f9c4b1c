/*
 * Tells WPF where the program's theme styles are: the custom controls' default styles are in
 * Themes/Generic.xaml of this assembly, and there are no theme-specific dictionaries.
 */
using System.Windows;

[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]
