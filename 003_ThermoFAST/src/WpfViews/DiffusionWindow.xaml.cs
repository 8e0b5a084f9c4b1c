/*
 * Reads pressure, temperature and solvent inputs and runs the shared diffusion calculator held by
 * the controller. When that calculator reports valid output, the window rebuilds the DataGrid
 * columns for the Maxwell-Stefan, Fickian and thermodynamic factor tables from each table's column
 * names. It then builds a separate self-diffusion table by running a pure-component calculator for
 * every mixture component. The edit handlers mark the output invalid and hide the result tabs, and
 * the copy button puts the selected tab's table on the clipboard as text. Diffusion column headers
 * are parsed from column names into a D symbol with superscript and subscript parts.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Documents;
using ThermoFAST.Diffusion;
using ThermoFAST.Mixture;
using ThermoFAST.Message;
using ThermoFAST.Physical;
using ThermoFAST.Utility;

namespace ThermoFAST.WpfViews
{
    public partial class DiffusionWindow : Window
    {
        /// <summary>
        /// Supplies the mixture, the user's units, the message queue and the diffusion calculator
        /// that every handler here reads.
        /// </summary>
        private readonly TFCalculator controller;

        /// <summary>
        /// Cached from controller.DiffusionCalculator in the constructor, so every handler works on
        /// this one calculator object.
        /// </summary>
        private readonly Calculator calculator;
        /// <summary>
        /// Stays null until the first successful calculation and is replaced on each later one; the
        /// copy handler and the unit handler both check for null.
        /// </summary>
        private SelfDiffusionCoefficientTable selfDiffusionTable;
        /// <summary>
        /// Kept so the handler that opens it can reuse the dialog while it is still loaded instead
        /// of creating a new one.
        /// </summary>
        public SelfDiffusionWindow selfDiffusionWindow;

        public DiffusionWindow(TFCalculator controller)
        {
            // Must run first, because the named controls used below only exist after
            // InitializeComponent.
            InitializeComponent();
            this.controller = controller;
            calculator = controller.DiffusionCalculator;
            // XAML bindings such as {Binding pressureUnits} find their values by these anonymous
            // member names, so renaming a member breaks the matching binding.
            DataContext = new { controller, userMixture = controller.UserMixture, units = controller.UserUnits, pressureUnits = Unit.CustomPressureUnits, temperatureUnits = Unit.CustomTemperatureUnits, diffusivityUnits = Unit.CustomDiffusivityUnits, calculator };
            // Results stay hidden until a calculation succeeds.
            tabControlResults.Visibility = Visibility.Hidden;

            // ItemsSource is set only here for these three grids; their Populate methods rebuild
            // only the columns, so rows always come from these Items collections.
            dataGridMSDiffusion.ItemsSource = calculator.MSDiffusionCoefficientTable.Items;
            dataGridDiffusion.ItemsSource = calculator.FickDiffusionCoefficientTable.Items;
            dataGridMatrix.ItemsSource = calculator.ThermodynamicFactorTable.Items;

            // Sets the label from the table's current column count, before any calculation has
            // run.
            UpdateDiffusionTitle();
            PopulateInfoButton();
        }

        private void ButtonCalculate_Click(object sender, RoutedEventArgs e)
        {
            // Run is skipped when the inputs are not valid; OutputValid alone then decides which
            // branch is taken.
            if (calculator.IsValid) calculator.Run();

            if (calculator.OutputValid)
            {
                UpdateDiffusionTitle();
                PopulateInfoButton();
                // Columns are rebuilt after every run because the number of value columns follows
                // the table's ColumnCount.
                PopulateFickDiffusionCoefficientTable(dataGridDiffusion, calculator.FickDiffusionCoefficientTable);
                PopulateMSDiffusionCoefficientTable(dataGridMSDiffusion, calculator.MSDiffusionCoefficientTable);
                PopulateThermodynamicFactorTable(dataGridMatrix, calculator.ThermodynamicFactorTable);
                // Built after the main tables, using the pressure and temperature the main
                // calculator holds.
                selfDiffusionTable = BuildSelfDiffusionTable();
                PopulateSelfDiffusionCoefficientTable(dataGridSelfDiffusion, selfDiffusionTable);
                tabControlResults.Visibility = Visibility.Visible;
            }
            else
            {
                tabControlResults.Visibility = Visibility.Hidden;
                // A failed or disallowed run hides the tabs and queues a message instead of
                // showing old results.
                controller.Messages.Enqueue(new DiffusionCalculationNotAllowed());
            }

            // Processes everything in controller.Messages, both the message queued here and any
            // that were already waiting.
            Misc.ProcessMessages(controller.Messages);
        }

        private void ButtonPureSelfDiffusionCalculate_Click(object sender, RoutedEventArgs e)
        {
            // Writes the current pressure and temperature back through their own setters before
            // the dialog opens.
            calculator.Pressure = calculator.Pressure;
            calculator.Temperature = calculator.Temperature;

            // A new dialog is created when none exists or the previous one is no longer loaded.
            if (selfDiffusionWindow == null || !selfDiffusionWindow.IsLoaded)
            {
                selfDiffusionWindow = new SelfDiffusionWindow(controller);
                selfDiffusionWindow.ShowDialog();
            }

            selfDiffusionWindow.Focus();
        }

        private void UpdateDiffusionTitle()
        {
            // A ColumnCount of 2 selects the "Self Diffusion Coefficient" label; 3 or more selects
            // the plural Fickian label.
            if (calculator.ThermodynamicFactorTable.ColumnCount - 1 == 1)
            {
                txtFickLabel.Content = "Self Diffusion Coefficient";
                return;
            }

            txtFickLabel.Content = "Fickian Diffusion Coefficients";
        }

        private void ButtonCopy_Click(object sender, RoutedEventArgs e)
        {
            if (calculator.OutputValid)
            {
                // Tabs are checked in this order, and the first selected tab whose table has rows
                // is copied and ends the handler. With valid output but an empty table, nothing is
                // copied and no message is shown.
                if (tabThermodynamicFactor.IsSelected && calculator.ThermodynamicFactorTable.Items.Count > 0)
                {
                    Clipboard.SetText(calculator.ThermodynamicFactorTable.ToString());
                    Misc.ProcessMessage(new CopiedToClipboard());
                    return;
                }

                if (tabFickDiffusion.IsSelected && calculator.FickDiffusionCoefficientTable.Items.Count > 0)
                {
                    Clipboard.SetText(calculator.FickDiffusionCoefficientTable.ToString());
                    Misc.ProcessMessage(new CopiedToClipboard());
                    return;
                }

                if (tabMSDiffusion.IsSelected && calculator.MSDiffusionCoefficientTable.Items.Count > 0)
                {
                    Clipboard.SetText(calculator.MSDiffusionCoefficientTable.ToString());
                    Misc.ProcessMessage(new CopiedToClipboard());
                    return;
                }

                // The self-diffusion table also needs a null check, because it exists only after a
                // successful calculation.
                if (tabSelfDiffusion.IsSelected && selfDiffusionTable != null && selfDiffusionTable.Items.Count > 0)
                {
                    Clipboard.SetText(selfDiffusionTable.ToString());
                    Misc.ProcessMessage(new CopiedToClipboard());
                    return;
                }
            }
            else
            {
                // No data is copied while the output is invalid.
                Misc.ProcessMessage(new NoDataToCopy());
            }
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Focus goes back to the main window when there is one; the null-conditional call
            // skips this when MainWindow is null.
            Application.Current.MainWindow?.Focus();
        }

        private void TextBoxPressure_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // Return moves to the temperature box and selects its text, so typing replaces the
                // old value.
                textBoxTemperature.Focus();
                textBoxTemperature.SelectAll();
            }
        }

        private void TextBoxPressure_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Any edit makes the shown results stale, so the output is marked invalid and the tabs
            // are hidden until Calculate runs again.
            calculator.OutputValid = false;
            tabControlResults.Visibility = Visibility.Hidden;
        }

        private void TextBoxTemperature_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // Return from the temperature box moves focus to Calculate, ready to run.
                buttonCalculate.Focus();
            }
        }

        private void TextBoxTemperature_TextChanged(object sender, TextChangedEventArgs e)
        {
            calculator.OutputValid = false;
            tabControlResults.Visibility = Visibility.Hidden;
        }

        private void ComboBoxSolvent_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // A new solvent choice invalidates results the same way a pressure or temperature edit
            // does.
            calculator.OutputValid = false;
            tabControlResults.Visibility = Visibility.Hidden;
        }

        private void PopulateInfoButton()
        {
            // Runs both in the constructor and after each calculation; the titles, text and image
            // paths are fixed and the same every time.
            InfoButtonDiffusionGeneral.MessageTitle = "Diffusion Calculation";
            InfoButtonDiffusionGeneral.MessageBody =
                "This window provides tools for calculating and comparing diffusion-related quantities in fluid mixtures. "
                + "The available outputs include Maxwell-Stefan diffusivities, Fickian diffusivities, the thermodynamic factor matrix, and pure-component self-diffusivities.\n\n"
                + "Maxwell-Stefan diffusivities describe molecular mobility through frictional interactions between species. "
                + "Fickian diffusivities describe the relationship between diffusive fluxes and composition gradients. "
                + "The thermodynamic factor matrix accounts for mixture non-ideality and links the Maxwell-Stefan and Fickian formulations.\n\n"
                + "The pure diffusivity tab reports the self-diffusion coefficient of each pure component at the specified temperature and pressure, representing molecular mobility under pure-component conditions.";

            buttonInfoMSDiffusionEquation.MessageTitle = "Maxwell-Stefan Diffusivity";
            buttonInfoMSDiffusionEquation.ImageResourcePath = "/Resources/Images/Math/desc_ms_diffusion.png";

            buttonInfoFickDiffusionEquation.MessageTitle = "Fickian Diffusivity";
            buttonInfoFickDiffusionEquation.ImageResourcePath = "/Resources/Images/Math/desc_fick_diffusion.png";

            buttonInfoThermodynamicFactorEquation.MessageTitle = "Thermodynamic Factor Matrix";
            buttonInfoThermodynamicFactorEquation.ImageResourcePath = "/Resources/Images/Math/desc_thermodynamic_factor.png";

            infoButtonSelfDiffusion.MessageTitle = "Self-Diffusion Coefficient of Each Pure Component";
            infoButtonSelfDiffusion.ImageResourcePath = "/Resources/Images/Math/desc_self_diffusion.png";
        }

        /// <summary>
        /// Turns a column name into a header TextBlock: a symbol, an optional superscript and an
        /// optional subscript. For example, "D(1,2)" with superscript "MS" becomes D, superscript
        /// MS, subscript "1,2". A name without parentheses keeps only "D", so its own text never
        /// appears in the header.
        /// </summary>
        private TextBlock BuildDiffusionHeaderFromColumnName(string columnName, string superscript, bool useFickianGradientIndex = false)
        {
            string symbol = "D";
            string stagePart = "";
            string suffixPart = "";

            int openParen = columnName.IndexOf('(');
            int closeParen = columnName.IndexOf(')');

            // Text before "(" becomes the symbol only when the parenthesis is not the first
            // character; "(1,2)" keeps the default "D".
            if (openParen > 0)
                symbol = columnName.Substring(0, openParen);

            // The indices are read only when a ")" follows the "("; otherwise no subscript is
            // added.
            if (openParen >= 0 && closeParen > openParen)
            {
                string inside = columnName.Substring(openParen + 1, closeParen - openParen - 1);
                string[] parts = inside.Split(',');

                // Fickian mode changes only two-part indices. "D(1,3)" gives subscript "1,k" and
                // suffix " (k = 3)", while "D(i,j)" keeps subscript "i,j".
                if (useFickianGradientIndex && parts.Length == 2)
                {
                    string left = parts[0].Trim();
                    string right = parts[1].Trim();

                    // A concrete second index is turned into k and stated in the suffix; a generic
                    // letter is left in the subscript.
                    if (!IsGenericIndex(right))
                    {
                        stagePart = left + ",k";
                        suffixPart = $" (k = {right})";
                    }
                    else
                    {
                        stagePart = inside;
                    }
                }
                else
                {
                    stagePart = inside;
                }
            }

            var block = new TextBlock();
            block.Inlines.Add(new Run(symbol));

            // An empty or whitespace superscript adds no run, which is how the thermodynamic
            // factor headers get no superscript.
            if (!string.IsNullOrWhiteSpace(superscript))
            {
                block.Inlines.Add(new Run(superscript)
                {
                    BaselineAlignment = BaselineAlignment.Superscript,
                    FontSize = 10
                });
            }

            if (!string.IsNullOrWhiteSpace(stagePart))
            {
                block.Inlines.Add(new Run(stagePart)
                {
                    BaselineAlignment = BaselineAlignment.Subscript,
                    FontSize = 10
                });
            }

            if (!string.IsNullOrWhiteSpace(suffixPart))
            {
                block.Inlines.Add(new Run(suffixPart));
            }

            return block;
        }

        private bool IsGenericIndex(string value)
        {
            // The comparison ignores case, so "K" also counts as generic.
            return value.Equals("i", StringComparison.OrdinalIgnoreCase)
                || value.Equals("j", StringComparison.OrdinalIgnoreCase)
                || value.Equals("k", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Needs at least four column names: phase, the two components, then the Dij column whose
        /// header gets the "MS" superscript.
        /// </summary>
        public void PopulateMSDiffusionCoefficientTable(DataGrid dataGrid, MSDiffusionCoefficientTable msTable)
        {
            dataGrid.Columns.Clear();
            string[] headers = msTable.ColumnNames;

            dataGrid.Columns.Add(new DataGridTextColumn
            {
                Header = headers[0],
                Binding = new Binding(nameof(MSDiffusionCoefficientRow.PhaseName)),
                IsReadOnly = true
            });

            dataGrid.Columns.Add(new DataGridTextColumn
            {
                Header = headers[1],
                Binding = new Binding(nameof(MSDiffusionCoefficientRow.ComponentName1)),
                IsReadOnly = true
            });

            dataGrid.Columns.Add(new DataGridTextColumn
            {
                Header = headers[2],
                Binding = new Binding(nameof(MSDiffusionCoefficientRow.ComponentName2)),
                IsReadOnly = true
            });

            var dijColumn = new DataGridTextColumn
            {
                Header = BuildDiffusionHeaderFromColumnName(headers[3], "MS", false),
                Binding = new Binding(nameof(MSDiffusionCoefficientRow.Dij))
                {
                    Converter = (IValueConverter)FindResource("DoubleDisplayConverter")
                },
                IsReadOnly = true
            };
            dataGrid.Columns.Add(dijColumn);
        }


        /// <summary>
        /// Adds two fixed columns and then ColumnCount - 2 value columns. For example, ColumnCount
        /// 5 gives headers[2..4] bound to Values[0], Values[1] and Values[2].
        /// </summary>
        public void PopulateFickDiffusionCoefficientTable(DataGrid dataGrid, FickDiffusionCoefficientTable FickDiffusionCoefficientTable)
        {
            dataGrid.Columns.Clear();
            string[] headers = FickDiffusionCoefficientTable.ColumnNames;

            var phaseColumn = new DataGridTextColumn
            {
                Header = headers[0],
                Binding = new Binding(nameof(FickDiffusionCoefficientRow.PhaseName)),
                IsReadOnly = true
            };
            dataGrid.Columns.Add(phaseColumn);

            var componentColumn = new DataGridTextColumn
            {
                Header = headers[1],
                Binding = new Binding(nameof(FickDiffusionCoefficientRow.ComponentName)),
                IsReadOnly = true
            };
            dataGrid.Columns.Add(componentColumn);

            // The value columns assume that each row's Values list has at least ColumnCount - 2
            // entries, one for each index bound here.
            for (int i = 0; i < FickDiffusionCoefficientTable.ColumnCount - 2; i++)
            {
                var dataColumn = new DataGridTextColumn
                {
                    Header = BuildDiffusionHeaderFromColumnName(headers[i + 2], "Fick", true),
                    Binding = new Binding($"{nameof(FickDiffusionCoefficientRow.Values)}[{i}]")
                    {
                        Converter = (IValueConverter)FindResource("DoubleDisplayConverter")
                    },
                    IsReadOnly = true
                };
                dataGrid.Columns.Add(dataColumn);
            }
        }



        /// <summary>
        /// Uses the same layout as the Fickian table, but with an empty superscript, so its headers
        /// show only D and the subscript.
        /// </summary>
        public void PopulateThermodynamicFactorTable(DataGrid dataGrid, ThermodynamicFactorTable thermodynamicFactorTable)
        {
            dataGrid.Columns.Clear();
            string[] headers = thermodynamicFactorTable.ColumnNames;


            var phaseColumn = new DataGridTextColumn
            {
                Header = headers[0],
                Binding = new Binding(nameof(ThermodynamicFactorRow.PhaseName)),
                IsReadOnly = true
            };
            dataGrid.Columns.Add(phaseColumn);

            var componentColumn = new DataGridTextColumn
            {
                Header = headers[1],
                Binding = new Binding(nameof(ThermodynamicFactorRow.ComponentName)),
                IsReadOnly = true
            };
            dataGrid.Columns.Add(componentColumn);

            for (int i = 0; i < thermodynamicFactorTable.ColumnCount - 2; i++)
            {
                var dataColumn = new DataGridTextColumn
                {
                    Header = BuildDiffusionHeaderFromColumnName(headers[i + 2], "", true),
                    Binding = new Binding($"{nameof(ThermodynamicFactorRow.Values)}[{i}]")
                    {
                        Converter = (IValueConverter)FindResource("DoubleDisplayConverter")
                    },
                    IsReadOnly = true
                };
                dataGrid.Columns.Add(dataColumn);
            }
        }

        // Each pure component starts a new calculation context:
        // a pure-component calculator is rebuilt at the current
        // pressure and temperature and run through the diffusion module.
        private SelfDiffusionCoefficientTable BuildSelfDiffusionTable()
        {
            // Uses the user's current units, and the unit handler updates these units on the table
            // later.
            var table = new SelfDiffusionCoefficientTable(controller.UserUnits);

            // Read once before the loop, so every component is calculated at the same conditions.
            double originalPressure = controller.DiffusionCalculator.Pressure;
            double originalTemperature = controller.DiffusionCalculator.Temperature;

            int componentCount = controller.UserMixture.Count;
            for (int i = 0; i < componentCount; i++)
            {
                string phaseName = "";
                // These defaults remain when the run fails, gives no valid output, returns no rows
                // or throws. The component then still gets a row, with an empty phase and NaN.
                double selfDiffusion = double.NaN;
                
                try
                {
                    var selectedComponent = controller.UserMixture.Items[i];

                    var pureCalculator = BuildPureCalculator(selectedComponent, originalPressure, originalTemperature);

                    if (pureCalculator.DiffusionCalculator.IsValid)
                        pureCalculator.DiffusionCalculator.Run();

                    if (pureCalculator.DiffusionCalculator.OutputValid)
                    {
                        var pureTable = pureCalculator.DiffusionCalculator.FickDiffusionCoefficientTable;

                        // Only the first value of the first row is taken as the pure component's
                        // self-diffusion coefficient.
                        if (pureTable != null && pureTable.Items != null && pureTable.Items.Count > 0)
                        {
                            var firstRow = pureTable.Items[0];
                            phaseName = firstRow.PhaseName;

                            if (firstRow.Values != null && firstRow.Values.Count > 0)
                                selfDiffusion = firstRow.Values[0];
                        }
                    }
                }
                catch
                {
                    // Leave default values in place if this component could not be computed.
                }

                var row = new FickDiffusionCoefficientRow(
                    phaseName,
                    controller.UserMixture.ComponentNames[i],
                    1
                );

                row.Values[0] = selfDiffusion;
                table.Items.Add(row);
            }

            return table;
        }


        /// <summary>
        /// Expects three column names. Unlike the other grids, ItemsSource is reassigned here
        /// because a new table object is built on each run.
        /// </summary>
        public void PopulateSelfDiffusionCoefficientTable(DataGrid dataGrid, SelfDiffusionCoefficientTable table)
        {
            dataGrid.Columns.Clear();
            string[] headers = table.ColumnNames;

            dataGrid.Columns.Add(new DataGridTextColumn
            {
                Header = headers[0],
                Binding = new Binding(nameof(FickDiffusionCoefficientRow.PhaseName)),
                IsReadOnly = true
            });

            dataGrid.Columns.Add(new DataGridTextColumn
            {
                Header = headers[1],
                Binding = new Binding(nameof(FickDiffusionCoefficientRow.ComponentName)),
                IsReadOnly = true
            });

            dataGrid.Columns.Add(new DataGridTextColumn
            {
                Header = headers[2],
                Binding = new Binding($"{nameof(FickDiffusionCoefficientRow.Values)}[0]")
                {
                    Converter = (IValueConverter)FindResource("DoubleDisplayConverter")
                },
                IsReadOnly = true
            });

            dataGrid.ItemsSource = table.Items;
        }

        private TFCalculator BuildPureCalculator(MixtureComponent selectedComponent, double pressure, double temperature)
        {
            // Passes the user's pressure, temperature and diffusivity units together with the
            // values read from the main calculator.
            return PureDiffusionCalculator.Create(
                controller,
                selectedComponent,
                pressure,
                temperature,
                controller.UserUnits.PressureUnit,
                controller.UserUnits.TemperatureUnit,
                controller.UserUnits.DiffusivityUnit);
        }

        /// <summary>
        /// Passes controller.UserUnits rather than the combo box's selected item. Before the first
        /// calculation the table is null and nothing happens.
        /// </summary>
        private void comBoxSelfDiffusivityUnit_SelectionChange(object sender, SelectionChangedEventArgs e)
        {
            // Update the self diffusion table to the selected unit, if the table has been calculated.
            selfDiffusionTable?.UpdateUnits(controller.UserUnits);
        }
    }
}
