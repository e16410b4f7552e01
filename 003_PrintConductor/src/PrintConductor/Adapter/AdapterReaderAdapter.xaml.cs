/*
 * Builds a property-grid dialog for a consumer's mapper settings, working on a deep clone of the
 * consumer's rules. The constructor wires the reset button to ViewReader. ViewReader loads the
 * mapper's printer profile from the repository, builds settings items through CalcReader and adds
 * a guid item via PostReader. It then merges reflected Sprocket properties with the tail of the
 * settings list and puts the result in the grid. RateReader and ResolveReader are static helpers
 * that assemble mapper-specific item lists and rule lists. OK copies the grid items into _items
 * before closing.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using PrintConductor.Adapter.DataObjects;
using PrintConductor.Common;
using Utils;
using Utils.Controls;

namespace PrintConductor.Adapter
{
    /// <summary>
    /// Interaction logic for AdapterReaderAdapter.xaml
    /// </summary>
    public partial class AdapterReaderAdapter
    {
        /// <summary>
        /// Snapshot of the grid items taken when OK is pressed; it stays null if the dialog is
        /// cancelled.
        /// </summary>
        private PropertyItemList _items;
        private readonly Consumers.RegistryStubConsumer _consumer;
        private readonly Rules.Reponse _rules;
        private string eventStub;

        /// <summary>
        /// When withoutRules is true, _rules is null. RateReader and CalcReader read _rules, so they
        /// need a false flag. The deep clone keeps edits apart from consumer.Rules.
        /// </summary>
        public AdapterReaderAdapter(Consumers.RegistryStubConsumer consumer, bool withoutRules)
        {
            InitializeComponent();
            _consumer = consumer;
            _rules = withoutRules
                ? null
                : Utils.DeepClone(consumer.Rules);

            // OK and Cancel get their handlers from VisitReader once the window has loaded, not
            // here.
            Loaded += VisitReader;
            // ViewReader is the only method here that fills Pg_pg, and it runs on a reset click.
            ResetToDefault_btn.Click += ViewReader;
            Help_btn.Click += PatchReader;
        }

        /// <summary>
        /// Copies each dictionary entry into a (key, value) tuple in the dictionary's enumeration
        /// order; an empty dictionary gives an empty list, and a null one makes Select throw
        /// ArgumentNullException.
        /// </summary>
        private static List<Tuple<string, int>> CustomizeReader(Dictionary<string, int> param)
        {
            var list0 = param.Select(kvp => new Tuple<string, int>(kvp.Key, kvp.Value)).ToList();
            return list0;
        }

        /// <summary>
        /// Both lists start from the shared SystemRules and CustomRules sources. A "Generic" mapper
        /// keeps both, while the text-file and Excel mappers keep the system list and set tag to
        /// null, so callers must allow a null second list. Any other mapper falls through with the
        /// initial pair, so an unknown mapper name gets the same result as "Generic".
        /// </summary>
        internal static void ResolveReader(Consumers.RegistryStubConsumer asset, out List<Tuple<string, int>> b, out List<Tuple<string, int>> tag)
        {
            b = CustomizeReader(Rules.Reponse.Source.SystemRules);
            tag = CustomizeReader(Rules.Reponse.Source.CustomRules);

            if (asset.Mapper == "Generic")
            {
                b = CustomizeReader(Rules.Reponse.Source.SystemRules);
                tag = CustomizeReader(Rules.Reponse.Source.CustomRules);
                return;
            }

            if (asset.Mapper == Utils.TextFileMapper)
            {
                b = CustomizeReader(Rules.Reponse.Source.SystemRules);
                tag = null;
                return;
            }

            if (asset.Mapper == Utils.ExcelFileMapper)
            {
                b = CustomizeReader(Rules.Reponse.Source.SystemRules);
                tag = null;
            }
        }

        private void VisitReader(object first, RoutedEventArgs caller)
        {
            Cancel_btn.Click += CallReader;
            Ok_btn.Click += ConcatReader;
        }

        /// <summary>
        /// Builds the settings item list for cont's mapper from asset's cloned rules, so asset must
        /// have been built with withoutRules false or the first _rules access throws.
        /// </summary>
        internal static PropertyItemList RateReader(AdapterReaderAdapter asset, Consumers.RegistryStubConsumer cont, string pool, List<Tuple<string, int>> connection2, List<Tuple<string, int>> ord3)
        {
            PrintConductor.Rules.Schema mapperSchema;

            // The cloned schema is reused only when it exists and was made for the same mapper; a
            // schema named for the Excel mapper with cont.Mapper "Generic" is replaced by a fresh
            // Schema("Generic").
            if ((asset._rules.Schema == null) || (asset._rules.Schema.MapperName != cont.Mapper))
                mapperSchema = new PrintConductor.Rules.Schema(cont.Mapper);
            else
                mapperSchema = asset._rules.Schema;

            PrintConductor.Rules.Settings mapperSettings;

            // Settings with a blank Driver count as unset and are replaced by a default Settings
            // object, so a saved Driver of "  " yields defaults.
            if ((asset._rules.Settings == null) || (string.IsNullOrWhiteSpace(asset._rules.Settings.Driver) == true))
                mapperSettings = new PrintConductor.Rules.Settings();
            else
                mapperSettings = asset._rules.Settings;

            PropertyItemList list0;

            // Only the Excel mapper gets the API-restriction and processing error threshold
            // editors; every mapper gets the Driver editor keyed from the XlsxMapper.MapperDriver
            // system rule.
            if (cont.Mapper == Utils.ExcelFileMapper)
            {
                list0 = PrintConductor.Rules.Reponse.GetPropertyItemsImpl(mapperSettings, mapperSchema, nameof(PrintConductor.Rules.Settings), connection2);
                // System-rule lookups use the dictionary indexer, so a missing key throws
                // KeyNotFoundException while the list is being built.
                list0.EditableTypeReference_Add(nameof(Rules.Settings.Driver), PrintConductor.Rules.Reponse.Source.SystemRules["XlsxMapper.MapperDriver"]);
                list0.EditableTypeReference_Add(nameof(Rules.Settings.EnableApiRestrictions), 181);
                list0.EditableTypeReference_Add(nameof(Rules.Settings.ProcessingMaxErrorThreshold), PrintConductor.Rules.Reponse.Source.SystemRules["XlsxMapper.MapperProcessingMaxErrorThreshold"]);
            }
            else
            {
                // DefaultMapper, GenericMapper, TextFileMapper, Null.
                list0 = PrintConductor.Rules.Reponse.GetPropertyItemsImpl(mapperSettings, mapperSchema, nameof(PrintConductor.Rules.Settings), connection2);
                list0.EditableTypeReference_Add(nameof(Rules.Settings.Driver), PrintConductor.Rules.Reponse.Source.SystemRules["XlsxMapper.MapperDriver"]);
            }

            // The sections below are added for every mapper, in this order: Global, Span, Rules,
            // Columns, Mapping, Fields and Content.
            list0.Categories_Add("Global", 170, nameof(Rules.Settings.ApiProviders));
            list0.EditableTypeReference_Add(nameof(Rules.Settings.ApiKey), 60);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.ApiUrl), 179);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.ApiUrlRequest), 180);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.ApiKey), 225);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.ApiUrl), 227);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.BackupToPath), 150);

            list0.Categories_Add("Span", 171, nameof(Rules.Settings.Span));
            list0.EditableEnumerationConverter_Add(nameof(Rules.Settings.IsFormattedCsv), PrintConductor.Rules.Reponse.Source.SystemRules["XlsxMapper.MapperIsFormattedCsv"]);
            // TableName gets its choices from Providers.Tables.
            list0.EditableEnumerationConverter_Add(nameof(Rules.Settings.TableName), 200, Providers.Tables);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.DataStartCell), 195);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.EndCell), 196);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.EndRow), 197);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.InitiatedAt), 133);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.ProhibitedAt), 134);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.MaxErrorThreshold), 136);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.MaxErrorColumn), 137);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.MaxErrorThreshold), 182);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.MaxErrorColumn), 183);

            list0.Categories_Add("Rules", 157, nameof(Rules.Settings.CustomRules));
            list0.EditableTypeReference_Add(nameof(Rules.Settings.CustomRules), PrintConductor.Rules.Reponse.Source.SystemRules["XlsxMapper.MapperCustomRules"]);

            list0.Categories_Add("Columns", 157, nameof(Rules.Schema.CustomSchema));
            list0.EditableTypeReference_Add(nameof(Rules.Schema.CustomSchema), PrintConductor.Rules.Reponse.Source.SystemRules["XlsxMapper.MapperCustomSchema"]);

            list0.Categories_Add("Mapping", 158, nameof(Rules.Settings.SystemRules));
            list0.EditableTypeReference_Add(nameof(Rules.Settings.SystemRules), PrintConductor.Rules.Reponse.Source.SystemRules["XlsxMapper.MapperSystemRules"]);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.VisitedRule), 159);
            list0.EditableTypeReference_Add(nameof(Rules.Settings.VisitedRule), 226);
            list0.EditableEnumerationConverter_Add(nameof(Rules.Schema.SystemSchema), 199);

            list0.EditableTypeReference_Add(nameof(Rules.Settings.ExportAllColumnNames), 183);

            // This SpecialColumns instance only supplies member names through nameof for the
            // Fields and Content editors.
            var fields = new Rules.SpecialColumns();
            list0.Categories_Add("Fields", 183, nameof(Rules.Schema.Fields));
            list0.EditableEnumerationConverter_Add(nameof(fields.Filename), 220);
            list0.EditableEnumerationConverter_Add(nameof(fields.JobName), 221);

            list0.Categories_Add("Content", 184, nameof(Rules.Schema.Fields));
            list0.EditableEnumerationConverter_Add(nameof(fields.JobName), 222);
            list0.EditableEnumerationConverter_Add(nameof(fields.JobCompleteNotifyEmailAddr), 223);
            return list0;
        }

        private void StopReader(string info)
        {
        }

        /// <summary>
        /// Makes the grid's settings items from the cloned rules. Settings with a blank Driver are
        /// swapped for defaults as in RateReader, but the schema is passed as it is. It reads
        /// _rules directly, so it needs a dialog built with withoutRules false; ViewReader checks
        /// this before calling.
        /// </summary>
        public PropertyItemList CalcReader(string asset, string second)
        {
            PrintConductor.Rules.Settings mapperSettings;

            if ((_rules.Settings == null) || (string.IsNullOrWhiteSpace(_rules.Settings.Driver) == true))
                mapperSettings = new PrintConductor.Rules.Settings();
            else
                mapperSettings = _rules.Settings;

            return PrintConductor.Rules.Reponse.GetPropertyItemsImpl(mapperSettings, _rules.Schema, nameof(PrintConductor.Rules.Schema));
        }

        /// <summary>
        /// Makes sure the profile and the item list carry a guid. A profile rebuilt from the
        /// serialized state text supplies the guid when reg has none. A guid item bound to reg is
        /// appended to asset2 only if none exists, so repeated calls don't add a second one.
        /// </summary>
        private static void PostReader(AdapterReaderAdapter asset, TaskProcessor.Communicator.Tp_PrinterProfile reg, string state, PropertyItemList asset2)
        {
            var ps = new PrintConductor.TaskProcessor.Communicator.Tp_PrinterProfile(state);

            if (reg.guid == null)
                reg.guid = ps.guid;

            if (asset2.Item(nameof(PrintConductor.TaskProcessor.Communicator.Tp_PrinterProfile.guid)) == null)
                asset2.Add(new ItemProp(reg, nameof(PrintConductor.TaskProcessor.Communicator.Tp_PrinterProfile.guid), typeof(PrintConductor.TaskProcessor.Communicator.Tp_PrinterProfile), asset));
        }

        private void ViewReader(object first, RoutedEventArgs selection)
        {
            if (_rules == null)
                return;

            // Only the text-file and Excel mappers keep their own name; every other mapper,
            // including null, loads the "Generic" profile.
            var mappername = (((_consumer.Mapper == Utils.TextFileMapper) || ((_consumer.Mapper == Utils.ExcelFileMapper))) ? _consumer.Mapper : "Generic");
            var tcm = TaskConfigurationMapper.GetTcmPath(_consumer.Repository, mappername);
            // The profile is loaded from the repository's configuration path and serialized
            // straight back; that text is what PostReader rebuilds a profile from.
            var reg = TaskProcessor.Communicator.Tp_PrinterProfile.DeSerializeObject(tcm);
            var state = TaskProcessor.Communicator.Tp_PrinterProfile.SerializeObject(reg);
            var asset2 = CalcReader(mappername, state);

            PostReader(this, reg, state, asset2);

            var prop0 = new Rules.Sprocket();
            var itemList = new PropertyItemList();
            // Grid rows come from Sprocket's public properties via reflection, but each row is
            // bound to reg as a Tp_PrinterProfile property of the same name.
            var props0 = prop0.GetType().GetProperties();

            foreach (var prop in props0)
            {
                // A property is shown only if it carries Browsable(true) and is not marked
                // ReadOnly(true); one with no BrowsableAttribute at all is skipped.
                var attr = prop.GetCustomAttributes(typeof(BrowsableAttribute), false);
                if (0 == attr.Length) continue;
                var browsable = attr[0] as BrowsableAttribute;
                if (false == browsable.Browsable) continue;

                attr = prop.GetCustomAttributes(typeof(ReadOnlyAttribute), false);
                var isReadOnly =
                    (0 != attr.Length) && (((ReadOnlyAttribute)attr[0]).IsReadOnly);

                if (isReadOnly == true) continue;

                // Every property that passes the filters must carry both DisplayName and
                // Description attributes, since attr[0] is read without a length check.
                attr = prop.GetCustomAttributes(typeof(DisplayNameAttribute), false);
                var displayName = attr[0] as DisplayNameAttribute;

                attr = prop.GetCustomAttributes(typeof(DescriptionAttribute), false);
                var description = attr[0] as DescriptionAttribute;
                var item = new ItemProp(reg, prop.Name, typeof(PrintConductor.TaskProcessor.Communicator.Tp_PrinterProfile), asset2, displayName.DisplayName, description.Description);
                itemList.Add(item);
            }

            // Puts expandable items first (false sorts before true on !IsExpandable), then sorts
            // by display name; an expandable Zoom with plain Alpha and Beta gives Zoom, Alpha,
            // Beta.
            itemList = new PropertyItemList(itemList.OrderBy(i => !i.IsExpandable).ThenBy(i => i.DisplayName).ToList());

            itemList.Categories_Add(new ItemProp(reg, nameof(PrintConductor.TaskProcessor.Communicator.Tp_PrinterProfile)), "Window Media-Box");
            itemList.Categories_Add(new ItemProp(reg, nameof(PrintConductor.TaskProcessor.Communicator.Tp_PrinterProfile)), "Row Location");
            itemList.Categories_Add(new ItemProp(reg, nameof(PrintConductor.TaskProcessor.Communicator.Tp_PrinterProfile)), "Stamp Overlay");
            itemList.Categories_Add(new ItemProp(reg, nameof(PrintConductor.TaskProcessor.Communicator.Tp_PrinterProfile)), "Font Size");
            itemList.Categories_Add(new ItemProp(reg, nameof(PrintConductor.TaskProcessor.Communicator.Tp_PrinterProfile)), "Simple Hack");
            itemList.Categories_Add(new ItemProp(reg, nameof(PrintConductor.TaskProcessor.Communicator.Tp_PrinterProfile)), "PrintTicket Fields");

            // Drops the first seven settings items and keeps the rest under Printer Settings. With
            // 10 items in asset2, only items 8 to 10 appear, including a guid item if PostReader
            // appended one.
            var tokens = new PropertyItemList(asset2.Skip(7).ToList());
            tokens.Categories_Add(new ItemProp(reg, nameof(PrintConductor.TaskProcessor.Communicator.Tp_PrinterProfile)), "Printer Settings");

            // The grid shows the reflected profile rows first, then the printer settings.
            var result = new PropertyItemList();
            result.AddRange(itemList);
            result.AddRange(tokens);

            Pg_pg.PropertyItems = result;
        }

        private void PatchReader(object res, RoutedEventArgs map)
        {
        }

        private void ConcatReader(object config, RoutedEventArgs vis)
        {
            // Copies the grid items before DialogResult ends the dialog, so the edited list
            // survives in _items after the window closes.
            _items = Pg_pg.PropertyItems;
            DialogResult = true;
        }

        private void CallReader(object v, RoutedEventArgs ivk)
        {
            // A false DialogResult ends the dialog without touching _items.
            DialogResult = false;
        }
    }
}
