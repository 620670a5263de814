Option Compare Text

Imports System.ComponentModel


''' <summary>
''' Holds one operator's rights as independent Boolean flags, each shown as one row of a property
''' grid. A new instance starts with every flag False, because that is the Boolean default, so it
''' grants nothing until a flag is set. Each module has a head flag, such as Racuni, and separate
''' action flags, such as RacuniUnos or RacuniBrisanje. No setter touches any other flag, so
''' clearing a head flag leaves its action flags as they were.
''' </summary>
Public Class OperaterOpcije
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Every flag follows this pattern: a private field, and a property whose setter stores the
    ''' value and then raises PropertyChanged with the property's own name. That string must match
    ''' the property name exactly, or a bound control will not refresh that row. Rename the property
    ''' and the string together. The event fires on every set, even when the value is unchanged.
    ''' </summary>
    Private _Fiskalizacija As Boolean
    ''' <summary>
    ''' The CategoryAttribute text decides which group a row appears in. Flags of one module must
    ''' carry exactly the same text, including diacritics and spaces, or the grid splits them into
    ''' separate groups. With no DisplayName, the grid labels the row with the property name.
    ''' </summary>
    <CategoryAttribute("Fiskalizacija")>
    Public Property Fiskalizacija As Boolean
        Get
            ' The getter returns the stored field with no computation. What a caller reads is the
            ' last value written through the setter, or False if nothing has been written. No
            ' other flag is consulted on the way, whether a head flag of another module or an
            ' action flag of this one.
            Return _Fiskalizacija
        End Get
        Set(value As Boolean)
            ' The field is stored before the event on the next line is raised. A handler that
            ' reads Fiskalizacija back while handling the event therefore already sees the new
            ' value. If the two lines were swapped, that handler would read the old value and
            ' could redraw the row wrongly.
            _Fiskalizacija = value
            ' Handlers run synchronously inside this setter. If a handler throws, the exception
            ' leaves the setter and reaches the caller. The field was already written on the line
            ' above, though, so the new value stays stored even though the caller sees a failure.
            NotifyPropertyChanged("Fiskalizacija")
        End Set
    End Property

    ''' <summary>
    ''' Like every backing field in the class, this one is read only by its own getter and written
    ''' only by its own setter. SveFalse and SveTrue also reach it through the property and not the
    ''' field, and that is what makes their bulk changes visible to a bound grid.
    ''' </summary>
    Private _Fondovi As Boolean
    ''' <summary>
    ''' No other flag here carries the "Fondovi" category text, so this group holds a single row.
    ''' Because there is no DisplayName, the grid labels that row "Fondovi", the same word as the
    ''' group header.
    ''' </summary>
    <CategoryAttribute("Fondovi")>
    Public Property Fondovi As Boolean
        Get
            Return _Fondovi
        End Get
        Set(value As Boolean)
            ' Example: an operator made with New and then given only Fondovi = True ends with this
            ' one flag True and every other flag still False. Nothing else is switched on along
            ' with it.
            _Fondovi = value
            NotifyPropertyChanged("Fondovi")
        End Set
    End Property

    Private _OstaliPodatci As Boolean
    ''' <summary>
    ''' The category text "Ostali podatci" contains a space that the property name lacks. The grid
    ''' groups rows by this text, so a new flag meant for this group must copy the text with its
    ''' space, not the property name.
    ''' </summary>
    <CategoryAttribute("Ostali podatci")>
    Public Property OstaliPodatci As Boolean
        Get
            Return _OstaliPodatci
        End Get
        Set(value As Boolean)
            _OstaliPodatci = value
            NotifyPropertyChanged("OstaliPodatci")
        End Set
    End Property

    Private _ZiroRacuni As Boolean
    ''' <summary>
    ''' The category text is written with diacritics, while the property name uses plain letters. A
    ''' search of the code for "Ziro racuni" will not find this attribute. Search for the exact
    ''' accented text shown in the grid header instead.
    ''' </summary>
    <CategoryAttribute("Žiro računi")>
    Public Property ZiroRacuni As Boolean
        Get
            Return _ZiroRacuni
        End Get
        Set(value As Boolean)
            ' Setting ZiroRacuni changes only this field. To take away several related rights, a
            ' caller must set each flag itself, or use SveFalse to clear every flag at once and
            ' then grant back the ones that are still wanted.
            _ZiroRacuni = value
            NotifyPropertyChanged("ZiroRacuni")
        End Set
    End Property

    Private _BlagajnickoPoslovanje As Boolean
    ''' <summary>
    ''' Only this flag carries the "Blagajničko poslovanje" text here, so its group has one row. The
    ''' row is labelled BlagajnickoPoslovanje without the diacritic, because the label falls back to
    ''' the property name and not to the category.
    ''' </summary>
    <CategoryAttribute("Blagajničko poslovanje")>
    Public Property BlagajnickoPoslovanje As Boolean
        Get
            Return _BlagajnickoPoslovanje
        End Get
        Set(value As Boolean)
            _BlagajnickoPoslovanje = value
            NotifyPropertyChanged("BlagajnickoPoslovanje")
        End Set
    End Property

    Private _TecajnaLista As Boolean
    ''' <summary>
    ''' As with the other accented categories, the header reads "Tečajna lista" while the row under
    ''' it reads "TecajnaLista". The header comes from this attribute, and the row label comes from
    ''' the property name because no DisplayName is given.
    ''' </summary>
    <CategoryAttribute("Tečajna lista")>
    Public Property TecajnaLista As Boolean
        Get
            Return _TecajnaLista
        End Get
        Set(value As Boolean)
            _TecajnaLista = value
            NotifyPropertyChanged("TecajnaLista")
        End Set
    End Property

    Private _Inventure As Boolean
    ''' <summary>
    ''' No action flags share this category here. The single Boolean below is therefore the whole
    ''' Inventure right that this object records, shown as one row under the "Inventure" header.
    ''' </summary>
    <CategoryAttribute("Inventure")>
    Public Property Inventure As Boolean
        Get
            Return _Inventure
        End Get
        Set(value As Boolean)
            _Inventure = value
            NotifyPropertyChanged("Inventure")
        End Set
    End Property

    Private _Statistika As Boolean
    <CategoryAttribute("Statistika")>
    Public Property Statistika As Boolean
        Get
            Return _Statistika
        End Get
        Set(value As Boolean)
            ' Example: after SveTrue, setting Statistika to False leaves every other flag True.
            ' The reverse case, SveFalse followed by Statistika = True, leaves Statistika as the
            ' only True flag. Either way, this setter touches one field and raises one event.
            _Statistika = value
            NotifyPropertyChanged("Statistika")
        End Set
    End Property

    Private _OpcijePrograma As Boolean
    ''' <summary>
    ''' OpcijePrograma and OpcijeTvrtka carry different category texts, so the grid shows them as
    ''' two separate groups. Granting local program options does not grant company-level settings,
    ''' and the reverse is true as well, because each setter writes only its own field.
    ''' </summary>
    <CategoryAttribute("Promjena lokalnih opcija programa")>
    Public Property OpcijePrograma As Boolean
        Get
            Return _OpcijePrograma
        End Get
        Set(value As Boolean)
            _OpcijePrograma = value
            NotifyPropertyChanged("OpcijePrograma")
        End Set
    End Property

    Private _OpcijeTvrtka As Boolean
    ''' <summary>
    ''' The category text here is long, and the grid shows it in full as the group header. The row
    ''' inside the group still reads "OpcijeTvrtka", because the label comes from the property name.
    ''' </summary>
    <CategoryAttribute("Promjena postavki programa na razini tvrtke")>
    Public Property OpcijeTvrtka As Boolean
        Get
            Return _OpcijeTvrtka
        End Get
        Set(value As Boolean)
            _OpcijeTvrtka = value
            NotifyPropertyChanged("OpcijeTvrtka")
        End Set
    End Property

    Private _NadogradnjaPrograma As Boolean
    ''' <summary>
    ''' NadogradnjaPrograma is a stand-alone flag with its own category. Changing it leaves
    ''' OpcijePrograma and OpcijeTvrtka untouched, even though all three concern settings of the
    ''' program.
    ''' </summary>
    <CategoryAttribute("Nadogradnja programa")>
    Public Property NadogradnjaPrograma As Boolean
        Get
            Return _NadogradnjaPrograma
        End Get
        Set(value As Boolean)
            _NadogradnjaPrograma = value
            NotifyPropertyChanged("NadogradnjaPrograma")
        End Set
    End Property

    Private _Planer As Boolean
    ''' <summary>
    ''' Planer and Podsjetnik, below, are two fields in two categories. Setting one never changes
    ''' the other, so a planner right does not imply a reminder right.
    ''' </summary>
    <CategoryAttribute("Planer")>
    Public Property Planer As Boolean
        Get
            Return _Planer
        End Get
        Set(value As Boolean)
            _Planer = value
            NotifyPropertyChanged("Planer")
        End Set
    End Property

    Private _Podsjetnik As Boolean
    <CategoryAttribute("Podsjetnik")>
    Public Property Podsjetnik As Boolean
        Get
            Return _Podsjetnik
        End Get
        Set(value As Boolean)
            _Podsjetnik = value
            NotifyPropertyChanged("Podsjetnik")
        End Set
    End Property


    Private _Izvodi As Boolean
    ''' <summary>
    ''' The header "Izvodi iz banaka" is longer than the property name. The row under it is labelled
    ''' "Izvodi", so the header is the only place the full wording appears.
    ''' </summary>
    <CategoryAttribute("Izvodi iz banaka")>
    Public Property Izvodi As Boolean
        Get
            Return _Izvodi
        End Get
        Set(value As Boolean)
            _Izvodi = value
            NotifyPropertyChanged("Izvodi")
        End Set
    End Property

    Private _Jezici As Boolean
    ''' <summary>
    ''' The category text joins two subjects, but the right behind them is one Boolean. Both are
    ''' therefore granted or withheld together. Splitting them would take a second property with its
    ''' own field and setter.
    ''' </summary>
    <CategoryAttribute("Jezici i tekstovi za ispis")>
    Public Property Jezici As Boolean
        Get
            Return _Jezici
        End Get
        Set(value As Boolean)
            _Jezici = value
            NotifyPropertyChanged("Jezici")
        End Set
    End Property

    Private _PeriodicnaProdaja As Boolean
    <CategoryAttribute("Periodična prodaja")>
    Public Property PeriodicnaProdaja As Boolean
        Get
            Return _PeriodicnaProdaja
        End Get
        Set(value As Boolean)
            _PeriodicnaProdaja = value
            NotifyPropertyChanged("PeriodicnaProdaja")
        End Set
    End Property

    Private _GrupiraniArtikli As Boolean
    ''' <summary>
    ''' The grid lists this flag under "Normativi i grupirani artikli". The header and the property
    ''' name do not begin with the same word, so when tracing the row back to code, look for either
    ''' text.
    ''' </summary>
    <CategoryAttribute("Normativi i grupirani artikli")>
    Public Property GrupiraniArtikli As Boolean
        Get
            Return _GrupiraniArtikli
        End Get
        Set(value As Boolean)
            _GrupiraniArtikli = value
            NotifyPropertyChanged("GrupiraniArtikli")
        End Set
    End Property

    Private _OperateriMojERacun As Boolean
    ''' <summary>
    ''' The three flags with the Operateri prefix each carry a different category text, so the grid
    ''' shows them in three separate groups, not one. A shared prefix in the property name plays no
    ''' part in grouping. Only identical category text puts rows together.
    ''' </summary>
    <CategoryAttribute("Dostava dokumenata putem Moj eRačun servisa")>
    Public Property OperateriMojERacun As Boolean
        Get
            Return _OperateriMojERacun
        End Get
        Set(value As Boolean)
            _OperateriMojERacun = value
            NotifyPropertyChanged("OperateriMojERacun")
        End Set
    End Property

    Private _OperateriManipulacija As Boolean
    ''' <summary>
    ''' OperateriManipulacija and OperateriPregledLog are independent fields. An operator allowed to
    ''' change operators is not, through this object, also allowed to view the event log, unless
    ''' that flag is set too.
    ''' </summary>
    <CategoryAttribute("Manipulacija operaterima")>
    Public Property OperateriManipulacija As Boolean
        Get
            Return _OperateriManipulacija
        End Get
        Set(value As Boolean)
            _OperateriManipulacija = value
            NotifyPropertyChanged("OperateriManipulacija")
        End Set
    End Property

    Private _OperateriPregledLog As Boolean
    <CategoryAttribute("Pregled dnevnika događaja")>
    Public Property OperateriPregledLog As Boolean
        Get
            Return _OperateriPregledLog
        End Get
        Set(value As Boolean)
            _OperateriPregledLog = value
            NotifyPropertyChanged("OperateriPregledLog")
        End Set
    End Property

    ''' <summary>
    ''' Baza shares the "Rad sa bazom podataka" category with BazaBackup, BazaRestore and BazaMreza.
    ''' Baza has no DisplayName, so its row shows "Baza", while the other three show their display
    ''' names.
    ''' </summary>
    Private _Baza As Boolean
    <CategoryAttribute("Rad sa bazom podataka")>
    Public Property Baza As Boolean
        Get
            ' Baza is read on its own. Its value says nothing about BazaBackup, BazaRestore or
            ' BazaMreza, which keep whatever values they were last given, even though all four sit
            ' in one group.
            Return _Baza
        End Get
        Set(value As Boolean)
            _Baza = value
            NotifyPropertyChanged("Baza")
        End Set
    End Property


    Private _BazaBackup As Boolean
    ''' <summary>
    ''' For this flag the grid shows "Backup", but reflection, binding and the NotifyPropertyChanged
    ''' string all use "BazaBackup". SveFalse and SveTrue therefore see this row by its property
    ''' name, and their IDOperater check compares against property names, never against display
    ''' names.
    ''' </summary>
    <CategoryAttribute("Rad sa bazom podataka")>
    <DisplayName("Backup")>
    Public Property BazaBackup As Boolean
        Get
            Return _BazaBackup
        End Get
        Set(value As Boolean)
            _BazaBackup = value
            ' The string here is the property name, not the display name. Passing "Backup" would
            ' announce a property that does not exist, and a binding listening for "BazaBackup"
            ' would then miss the change.
            NotifyPropertyChanged("BazaBackup")
        End Set
    End Property

    Private _BazaRestore As Boolean
    ''' <summary>
    ''' BazaRestore is separate from BazaBackup, so an operator can be allowed to make a backup
    ''' without being allowed to restore one, or the other way round. Each row in the group is
    ''' checked or cleared by itself.
    ''' </summary>
    <CategoryAttribute("Rad sa bazom podataka")>
    <DisplayName("Restore")>
    Public Property BazaRestore As Boolean
        Get
            Return _BazaRestore
        End Get
        Set(value As Boolean)
            _BazaRestore = value
            NotifyPropertyChanged("BazaRestore")
        End Set
    End Property

    Private _BazaMreza As Boolean
    ''' <summary>
    ''' The longer label lives only in this DisplayName. Changing it alters what the operator reads
    ''' in the grid but affects no code path, because no shown method reads DisplayName values.
    ''' </summary>
    <CategoryAttribute("Rad sa bazom podataka")>
    <DisplayName("Određivanje mrežnog direktorija")>
    Public Property BazaMreza As Boolean
        Get
            Return _BazaMreza
        End Get
        Set(value As Boolean)
            _BazaMreza = value
            NotifyPropertyChanged("BazaMreza")
        End Set
    End Property

    ''' <summary>
    ''' Izvjestaji is the head flag of the "Izvještaji" group. Every report flag below it is a
    ''' separate switch, and none of them reads this one.
    ''' </summary>
    Private _Izvjestaji As Boolean
    <CategoryAttribute("Izvještaji")>
    Public Property Izvjestaji As Boolean
        Get
            Return _Izvjestaji
        End Get
        Set(value As Boolean)
            ' Example: Izvjestaji = False together with IzvjestajiURA = True is a valid stored
            ' state. This setter does not clear IzvjestajiURA, so any check of report rights must
            ' decide for itself how the head flag and the report flags combine.
            _Izvjestaji = value
            NotifyPropertyChanged("Izvjestaji")
        End Set
    End Property

    Private _IzvjestajiPregledUtrzak As Boolean
    ''' <summary>
    ''' From here on, each report row is labelled by its DisplayName. The grid shows "Pregled
    ''' dnevnih utržaka", while the property, the field and the event string all use
    ''' IzvjestajiPregledUtrzak.
    ''' </summary>
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Pregled dnevnih utržaka")>
    Public Property IzvjestajiPregledUtrzak As Boolean
        Get
            Return _IzvjestajiPregledUtrzak
        End Get
        Set(value As Boolean)
            _IzvjestajiPregledUtrzak = value
            NotifyPropertyChanged("IzvjestajiPregledUtrzak")
        End Set
    End Property

    Private _IzvjestajiIRA As Boolean
    ''' <summary>
    ''' The operator never sees the short property name IzvjestajiIRA, because the row reads "Knjiga
    ''' izlaznih računa". To trace a row back to code, search for the DisplayName text, not for
    ''' words taken from the label.
    ''' </summary>
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Knjiga izlaznih računa")>
    Public Property IzvjestajiIRA As Boolean
        Get
            Return _IzvjestajiIRA
        End Get
        Set(value As Boolean)
            _IzvjestajiIRA = value
            NotifyPropertyChanged("IzvjestajiIRA")
        End Set
    End Property

    Private _IzvjestajiKarticeArtikala As Boolean
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Kartice artikala")>
    Public Property IzvjestajiKarticeArtikala As Boolean
        Get
            Return _IzvjestajiKarticeArtikala
        End Get
        Set(value As Boolean)
            _IzvjestajiKarticeArtikala = value
            NotifyPropertyChanged("IzvjestajiKarticeArtikala")
        End Set
    End Property

    Private _IzvjestajiKarticePartnera As Boolean
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Kartice partnera")>
    Public Property IzvjestajiKarticePartnera As Boolean
        Get
            Return _IzvjestajiKarticePartnera
        End Get
        Set(value As Boolean)
            _IzvjestajiKarticePartnera = value
            NotifyPropertyChanged("IzvjestajiKarticePartnera")
        End Set
    End Property

    Private _IzvjestajiKPI As Boolean
    ''' <summary>
    ''' IzvjestajiKPI follows the same rule as IzvjestajiIRA and IzvjestajiURA. The grid label is a
    ''' full phrase and the property name is not, so the two never match word for word.
    ''' </summary>
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Knjiga primitaka i izdataka")>
    Public Property IzvjestajiKPI As Boolean
        Get
            Return _IzvjestajiKPI
        End Get
        Set(value As Boolean)
            _IzvjestajiKPI = value
            NotifyPropertyChanged("IzvjestajiKPI")
        End Set
    End Property

    Private _IzvjestajiOpomene As Boolean
    ''' <summary>
    ''' The label names two related reports, but there is one Boolean behind it. The operator gets
    ''' both or neither, and the grid shows a single checkbox value for the row.
    ''' </summary>
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Knjiga dugovanja i opomene")>
    Public Property IzvjestajiOpomene As Boolean
        Get
            Return _IzvjestajiOpomene
        End Get
        Set(value As Boolean)
            _IzvjestajiOpomene = value
            NotifyPropertyChanged("IzvjestajiOpomene")
        End Set
    End Property

    Private _IzvjestajiPrometUsluga As Boolean
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Knjiga prodaje usluga")>
    Public Property IzvjestajiPrometUsluga As Boolean
        Get
            Return _IzvjestajiPrometUsluga
        End Get
        Set(value As Boolean)
            _IzvjestajiPrometUsluga = value
            NotifyPropertyChanged("IzvjestajiPrometUsluga")
        End Set
    End Property

    Private _IzvjestajiNabVrijedIzlazniRacuni As Boolean
    ''' <summary>
    ''' This label and the next one begin with the same words, "Nabavna vrijednost". They are
    ''' separate fields, so granting the report on outgoing invoices leaves the report on goods sold
    ''' False until it is set too.
    ''' </summary>
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Nabavna vrijednost izlaznih računa")>
    Public Property IzvjestajiNabVrijedIzlazniRacuni As Boolean
        Get
            Return _IzvjestajiNabVrijedIzlazniRacuni
        End Get
        Set(value As Boolean)
            _IzvjestajiNabVrijedIzlazniRacuni = value
            NotifyPropertyChanged("IzvjestajiNabVrijedIzlazniRacuni")
        End Set
    End Property

    Private _IzvjestajiNabVrijedProdaneRobe As Boolean
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Nabavna vrijednost prodane robe")>
    Public Property IzvjestajiNabVrijedProdaneRobe As Boolean
        Get
            Return _IzvjestajiNabVrijedProdaneRobe
        End Get
        Set(value As Boolean)
            _IzvjestajiNabVrijedProdaneRobe = value
            NotifyPropertyChanged("IzvjestajiNabVrijedProdaneRobe")
        End Set
    End Property

    Private _IzvjestajiProdanaRobaZbirno As Boolean
    ''' <summary>
    ''' The DisplayName includes parentheses, and the grid shows the text as written. Only the
    ''' category text, not this label, decides which group the row joins.
    ''' </summary>
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Prodana roba (zbirno)")>
    Public Property IzvjestajiProdanaRobaZbirno As Boolean
        Get
            Return _IzvjestajiProdanaRobaZbirno
        End Get
        Set(value As Boolean)
            _IzvjestajiProdanaRobaZbirno = value
            NotifyPropertyChanged("IzvjestajiProdanaRobaZbirno")
        End Set
    End Property

    Private _IzvjestajiRobnaKartica As Boolean
    ''' <summary>
    ''' IzvjestajiRobnaKartica and IzvjestajiKarticeArtikala cover similar ground but are two
    ''' separate fields. Setting one leaves the other as it was.
    ''' </summary>
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Robna kartica")>
    Public Property IzvjestajiRobnaKartica As Boolean
        Get
            Return _IzvjestajiRobnaKartica
        End Get
        Set(value As Boolean)
            _IzvjestajiRobnaKartica = value
            NotifyPropertyChanged("IzvjestajiRobnaKartica")
        End Set
    End Property

    Private _IzvjestajiURA As Boolean
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Knjiga ulaznih računa")>
    Public Property IzvjestajiURA As Boolean
        Get
            Return _IzvjestajiURA
        End Get
        Set(value As Boolean)
            _IzvjestajiURA = value
            NotifyPropertyChanged("IzvjestajiURA")
        End Set
    End Property

    Private _IzvjestajiZarada As Boolean
    ''' <summary>
    ''' IzvjestajiZarada is one more independent report switch in the Izvještaji group. Its value is
    ''' read and written only through this property, like every other report flag.
    ''' </summary>
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Pregled zarade")>
    Public Property IzvjestajiZarada As Boolean
        Get
            Return _IzvjestajiZarada
        End Get
        Set(value As Boolean)
            _IzvjestajiZarada = value
            NotifyPropertyChanged("IzvjestajiZarada")
        End Set
    End Property


    Private _IzvjestajiDatumi As Boolean
    ''' <summary>
    ''' IzvjestajiDatumi shares the Izvještaji category text exactly. If one character in that text
    ''' differed, this row would leave the group and form a one-row group of its own.
    ''' </summary>
    <CategoryAttribute("Izvještaji")>
    <DisplayName("Pregled po datumima")>
    Public Property IzvjestajiDatumi As Boolean
        Get
            Return _IzvjestajiDatumi
        End Get
        Set(value As Boolean)
            _IzvjestajiDatumi = value
            NotifyPropertyChanged("IzvjestajiDatumi")
        End Set
    End Property

    ''' <summary>
    ''' Racuni is the head flag of "Izlazni računi". The action flags below it keep their own values
    ''' regardless of what this flag is set to.
    ''' </summary>
    Private _Racuni As Boolean
    <CategoryAttribute("Izlazni računi")>
    Public Property Racuni As Boolean
        Get
            Return _Racuni
        End Get
        Set(value As Boolean)
            ' Example: after SveTrue, setting Racuni to False leaves RacuniUnos, RacuniBrisanje
            ' and the other invoice flags True, because this setter writes only _Racuni. Clearing
            ' the whole module takes one assignment per flag.
            _Racuni = value
            NotifyPropertyChanged("Racuni")
        End Set
    End Property

    Private _RacuniUnos As Boolean
    ''' <summary>
    ''' The label "Unos" is reused by the entry flag of every document module. Inside the grid, the
    ''' category header is the only thing that tells this row apart from AvansRacuniUnos or
    ''' PonudeUnos.
    ''' </summary>
    <CategoryAttribute("Izlazni računi")>
    <DisplayName("Unos")>
    Public Property RacuniUnos As Boolean
        Get
            Return _RacuniUnos
        End Get
        Set(value As Boolean)
            _RacuniUnos = value
            NotifyPropertyChanged("RacuniUnos")
        End Set
    End Property

    Private _RacuniPromjena As Boolean
    ''' <summary>
    ''' RacuniPromjena is stored apart from RacuniUnos. An operator can be allowed to create
    ''' invoices but not change them, or change them but not create them.
    ''' </summary>
    <CategoryAttribute("Izlazni računi")>
    <DisplayName("Promjena")>
    Public Property RacuniPromjena As Boolean
        Get
            Return _RacuniPromjena
        End Get
        Set(value As Boolean)
            _RacuniPromjena = value
            NotifyPropertyChanged("RacuniPromjena")
        End Set
    End Property

    Private _RacuniBrisanje As Boolean
    <CategoryAttribute("Izlazni računi")>
    <DisplayName("Brisanje")>
    Public Property RacuniBrisanje As Boolean
        Get
            Return _RacuniBrisanje
        End Get
        Set(value As Boolean)
            _RacuniBrisanje = value
            NotifyPropertyChanged("RacuniBrisanje")
        End Set
    End Property

    Private _RacuniStorno As Boolean
    ''' <summary>
    ''' RacuniStorno is separate from RacuniBrisanje, so an operator can be allowed to cancel an
    ''' invoice without being allowed to delete it, or the other way round.
    ''' </summary>
    <CategoryAttribute("Izlazni računi")>
    <DisplayName("Storno")>
    Public Property RacuniStorno As Boolean
        Get
            Return _RacuniStorno
        End Get
        Set(value As Boolean)
            _RacuniStorno = value
            NotifyPropertyChanged("RacuniStorno")
        End Set
    End Property

    Private _RacuniIspis As Boolean
    ''' <summary>
    ''' The label names printing, export and mail together, but the right is one Boolean. The three
    ''' actions therefore cannot be granted separately through this object.
    ''' </summary>
    <CategoryAttribute("Izlazni računi")>
    <DisplayName("Ispis, izvoz i slanje na mail")>
    Public Property RacuniIspis As Boolean
        Get
            Return _RacuniIspis
        End Get
        Set(value As Boolean)
            _RacuniIspis = value
            NotifyPropertyChanged("RacuniIspis")
        End Set
    End Property

    ''' <summary>
    ''' The explicit False initializer gives the same starting value that every other flag gets by
    ''' default.
    ''' </summary>
    Private _RacuniRenumeracija As Boolean = False
    ''' <summary>
    ''' The Renumeracija label recurs in most document modules, and each use belongs to its own
    ''' field. Renumbering rights on outgoing invoices do not extend to offers, delivery notes or
    ''' any other module.
    ''' </summary>
    <CategoryAttribute("Izlazni računi")>
    <DisplayName("Renumeracija")>
    Public Property RacuniRenumeracija As Boolean
        Get
            Return _RacuniRenumeracija
        End Get
        Set(value As Boolean)
            _RacuniRenumeracija = value
            NotifyPropertyChanged("RacuniRenumeracija")
        End Set
    End Property

    Private _RacuniPredlozak As Boolean
    ''' <summary>
    ''' Outgoing invoices label their template row "Predložak ispisa", while offers, delivery notes
    ''' and purchase orders use "Predložak za ispis". If rows are ever matched by label, both
    ''' wordings must be kept exactly as written.
    ''' </summary>
    <CategoryAttribute("Izlazni računi")>
    <DisplayName("Predložak ispisa")>
    Public Property RacuniPredlozak As Boolean
        Get
            Return _RacuniPredlozak
        End Get
        Set(value As Boolean)
            _RacuniPredlozak = value
            NotifyPropertyChanged("RacuniPredlozak")
        End Set
    End Property

    Private _RacuniOdobrenje As Boolean
    ''' <summary>
    ''' RacuniOdobrenje lives in the "Izlazni računi" group. It is not linked to the Odobrenja flags
    ''' further down, which have their own category, their own head flag and their own fields.
    ''' </summary>
    <CategoryAttribute("Izlazni računi")>
    <DisplayName("Odobrenja naknadnog popusta")>
    Public Property RacuniOdobrenje As Boolean
        Get
            Return _RacuniOdobrenje
        End Get
        Set(value As Boolean)
            _RacuniOdobrenje = value
            NotifyPropertyChanged("RacuniOdobrenje")
        End Set
    End Property


    Private _RacuniDodatneOpcije As Boolean
    ''' <summary>
    ''' The DisplayName ends with a space, so the row label is "Dodatne opcije " with that trailing
    ''' space. PonudeDodatneOpcije uses the same text, so matching either label exactly needs the
    ''' space.
    ''' </summary>
    <CategoryAttribute("Izlazni računi")>
    <DisplayName("Dodatne opcije ")>
    Public Property RacuniDodatneOpcije As Boolean
        Get
            Return _RacuniDodatneOpcije
        End Get
        Set(value As Boolean)
            _RacuniDodatneOpcije = value
            NotifyPropertyChanged("RacuniDodatneOpcije")
        End Set
    End Property

    ''' <summary>
    ''' VidiSve flags are set per document type. Granting it here does not grant it for offers,
    ''' delivery notes or any other module.
    ''' </summary>
    Private _RacuniVidiSve As Boolean
    ''' <summary>
    ''' The label "Vidi dokumente svih operatera" appears in many categories. Each belongs to its
    ''' own field, so the category header is what tells the rows apart in the grid.
    ''' </summary>
    <CategoryAttribute("Izlazni računi")>
    <DisplayName("Vidi dokumente svih operatera")>
    Public Property RacuniVidiSve As Boolean
        Get
            Return _RacuniVidiSve
        End Get
        Set(value As Boolean)
            _RacuniVidiSve = value
            NotifyPropertyChanged("RacuniVidiSve")
        End Set
    End Property

    ''' <summary>
    ''' The advance-invoice flags form their own category, separate from "Izlazni računi". Rights
    ''' given for ordinary invoices do not carry over to these.
    ''' </summary>
    Private _AvansRacuni As Boolean
    ''' <summary>
    ''' Every advance-invoice flag repeats this exact category text. One differing character would
    ''' move a row into a new group of its own, apart from the other advance-invoice rights.
    ''' </summary>
    <CategoryAttribute("Računi za primljene predujmove")>
    Public Property AvansRacuni As Boolean
        Get
            Return _AvansRacuni
        End Get
        Set(value As Boolean)
            _AvansRacuni = value
            NotifyPropertyChanged("AvansRacuni")
        End Set
    End Property

    Private _AvansRacuniUnos As Boolean
    ''' <summary>
    ''' AvansRacuniUnos and RacuniUnos both read "Unos" in the grid, but they are different fields
    ''' in different categories. Granting one leaves the other as it was.
    ''' </summary>
    <CategoryAttribute("Računi za primljene predujmove")>
    <DisplayName("Unos")>
    Public Property AvansRacuniUnos As Boolean
        Get
            Return _AvansRacuniUnos
        End Get
        Set(value As Boolean)
            _AvansRacuniUnos = value
            NotifyPropertyChanged("AvansRacuniUnos")
        End Set
    End Property

    Private _AvansRacuniPromjena As Boolean
    <CategoryAttribute("Računi za primljene predujmove")>
    <DisplayName("Promjena")>
    Public Property AvansRacuniPromjena As Boolean
        Get
            Return _AvansRacuniPromjena
        End Get
        Set(value As Boolean)
            _AvansRacuniPromjena = value
            NotifyPropertyChanged("AvansRacuniPromjena")
        End Set
    End Property

    Private _AvansRacuniBrisanje As Boolean
    <CategoryAttribute("Računi za primljene predujmove")>
    <DisplayName("Brisanje")>
    Public Property AvansRacuniBrisanje As Boolean
        Get
            Return _AvansRacuniBrisanje
        End Get
        Set(value As Boolean)
            _AvansRacuniBrisanje = value
            NotifyPropertyChanged("AvansRacuniBrisanje")
        End Set
    End Property

    Private _AvansRacuniStorno As Boolean
    <CategoryAttribute("Računi za primljene predujmove")>
    <DisplayName("Storno")>
    Public Property AvansRacuniStorno As Boolean
        Get
            Return _AvansRacuniStorno
        End Get
        Set(value As Boolean)
            _AvansRacuniStorno = value
            NotifyPropertyChanged("AvansRacuniStorno")
        End Set
    End Property

    Private _AvansRacuniIspis As Boolean
    <CategoryAttribute("Računi za primljene predujmove")>
    <DisplayName("Ispis, izvoz i slanje na mail")>
    Public Property AvansRacuniIspis As Boolean
        Get
            Return _AvansRacuniIspis
        End Get
        Set(value As Boolean)
            _AvansRacuniIspis = value
            NotifyPropertyChanged("AvansRacuniIspis")
        End Set
    End Property

    Private _AvansRacuniVidiSve As Boolean
    ''' <summary>
    ''' AvansRacuniVidiSve is declared before AvansRacuniRenumeracija, while outgoing invoices put
    ''' VidiSve last. The order of declaration has no effect on the stored values or on the events
    ''' raised.
    ''' </summary>
    <CategoryAttribute("Računi za primljene predujmove")>
    <DisplayName("Vidi dokumente svih operatera")>
    Public Property AvansRacuniVidiSve As Boolean
        Get
            Return _AvansRacuniVidiSve
        End Get
        Set(value As Boolean)
            _AvansRacuniVidiSve = value
            NotifyPropertyChanged("AvansRacuniVidiSve")
        End Set
    End Property

    Private _AvansRacuniRenumeracija As Boolean
    <CategoryAttribute("Računi za primljene predujmove")>
    <DisplayName("Renumeracija")>
    Public Property AvansRacuniRenumeracija As Boolean
        Get
            Return _AvansRacuniRenumeracija
        End Get
        Set(value As Boolean)
            _AvansRacuniRenumeracija = value
            NotifyPropertyChanged("AvansRacuniRenumeracija")
        End Set
    End Property

    Private _Ponude As Boolean
    ''' <summary>
    ''' The offers group follows the outgoing-invoice pattern: a head flag followed by separate
    ''' action flags for entry, change, deletion, cancelling, printing, renumbering, template, extra
    ''' options and viewing all operators' documents. Each has its own field.
    ''' </summary>
    <CategoryAttribute("Ponude")>
    Public Property Ponude As Boolean
        Get
            Return _Ponude
        End Get
        Set(value As Boolean)
            _Ponude = value
            NotifyPropertyChanged("Ponude")
        End Set
    End Property

    Private _PonudeUnos As Boolean
    <CategoryAttribute("Ponude")>
    <DisplayName("Unos")>
    Public Property PonudeUnos As Boolean
        Get
            Return _PonudeUnos
        End Get
        Set(value As Boolean)
            _PonudeUnos = value
            NotifyPropertyChanged("PonudeUnos")
        End Set
    End Property


    Private _PonudePromjena As Boolean
    <CategoryAttribute("Ponude")>
    <DisplayName("Promjena")>
    Public Property PonudePromjena As Boolean
        Get
            Return _PonudePromjena
        End Get
        Set(value As Boolean)
            _PonudePromjena = value
            NotifyPropertyChanged("PonudePromjena")
        End Set
    End Property

    Private _PonudeBrisanje As Boolean
    <CategoryAttribute("Ponude")>
    <DisplayName("Brisanje")>
    Public Property PonudeBrisanje As Boolean
        Get
            Return _PonudeBrisanje
        End Get
        Set(value As Boolean)
            _PonudeBrisanje = value
            NotifyPropertyChanged("PonudeBrisanje")
        End Set
    End Property

    Private _PonudeStorno As Boolean
    <CategoryAttribute("Ponude")>
    <DisplayName("Storno")>
    Public Property PonudeStorno As Boolean
        Get
            Return _PonudeStorno
        End Get
        Set(value As Boolean)
            _PonudeStorno = value
            NotifyPropertyChanged("PonudeStorno")
        End Set
    End Property

    Private _PonudeIspis As Boolean
    <CategoryAttribute("Ponude")>
    <DisplayName("Ispis, izvoz i slanje na mail")>
    Public Property PonudeIspis As Boolean
        Get
            Return _PonudeIspis
        End Get
        Set(value As Boolean)
            _PonudeIspis = value
            NotifyPropertyChanged("PonudeIspis")
        End Set
    End Property


    Private _PonudeRenumeracija As Boolean
    <CategoryAttribute("Ponude")>
    <DisplayName("Renumeracija")>
    Public Property PonudeRenumeracija As Boolean
        Get
            Return _PonudeRenumeracija
        End Get
        Set(value As Boolean)
            _PonudeRenumeracija = value
            NotifyPropertyChanged("PonudeRenumeracija")
        End Set
    End Property

    Private _PonudePredlozak As Boolean
    ''' <summary>
    ''' PonudePredlozak is labelled "Predložak za ispis", unlike RacuniPredlozak. The wording
    ''' differs, but the setter and the event work the same way.
    ''' </summary>
    <CategoryAttribute("Ponude")>
    <DisplayName("Predložak za ispis")>
    Public Property PonudePredlozak As Boolean
        Get
            Return _PonudePredlozak
        End Get
        Set(value As Boolean)
            _PonudePredlozak = value
            NotifyPropertyChanged("PonudePredlozak")
        End Set
    End Property

    Private _PonudeDodatneOpcije As Boolean
    ''' <summary>
    ''' The label equals RacuniDodatneOpcije's, trailing space included. Only the category tells the
    ''' two rows apart, and the two flags are stored independently.
    ''' </summary>
    <CategoryAttribute("Ponude")>
    <DisplayName("Dodatne opcije ")>
    Public Property PonudeDodatneOpcije As Boolean
        Get
            Return _PonudeDodatneOpcije
        End Get
        Set(value As Boolean)
            _PonudeDodatneOpcije = value
            NotifyPropertyChanged("PonudeDodatneOpcije")
        End Set
    End Property

    Private _PonudeVidiSve As Boolean
    ''' <summary>
    ''' PonudeVidiSve affects offers only. RacuniVidiSve, OtpremniceVidiSve and the rest keep their
    ''' own values when this one changes.
    ''' </summary>
    <CategoryAttribute("Ponude")>
    <DisplayName("Vidi dokumente svih operatera")>
    Public Property PonudeVidiSve As Boolean
        Get
            Return _PonudeVidiSve
        End Get
        Set(value As Boolean)
            _PonudeVidiSve = value
            NotifyPropertyChanged("PonudeVidiSve")
        End Set
    End Property


#Region "OTPREMNICE"


    Private _Otpremnice As Boolean
    ''' <summary>
    ''' The #Region lines above only fold the code in the editor and have no effect at run time. The
    ''' grid groups these rows by the category text "Otpremnice" set here.
    ''' </summary>
    <CategoryAttribute("Otpremnice")>
    Public Property Otpremnice As Boolean
        Get
            Return _Otpremnice
        End Get
        Set(value As Boolean)
            _Otpremnice = value
            NotifyPropertyChanged("Otpremnice")
        End Set
    End Property

    Private _OtpremniceUnos As Boolean
    <CategoryAttribute("Otpremnice")>
    <DisplayName("Unos")>
    Public Property OtpremniceUnos As Boolean
        Get
            Return _OtpremniceUnos
        End Get
        Set(value As Boolean)
            _OtpremniceUnos = value
            NotifyPropertyChanged("OtpremniceUnos")
        End Set
    End Property


    Private _OtpremnicePromjena As Boolean
    <CategoryAttribute("Otpremnice")>
    <DisplayName("Promjena")>
    Public Property OtpremnicePromjena As Boolean
        Get
            Return _OtpremnicePromjena
        End Get
        Set(value As Boolean)
            _OtpremnicePromjena = value
            NotifyPropertyChanged("OtpremnicePromjena")
        End Set
    End Property

    Private _OtpremniceBrisanje As Boolean
    <CategoryAttribute("Otpremnice")>
    <DisplayName("Brisanje")>
    Public Property OtpremniceBrisanje As Boolean
        Get
            Return _OtpremniceBrisanje
        End Get
        Set(value As Boolean)
            _OtpremniceBrisanje = value
            NotifyPropertyChanged("OtpremniceBrisanje")
        End Set
    End Property

    Private _OtpremniceStorno As Boolean
    <CategoryAttribute("Otpremnice")>
    <DisplayName("Storno")>
    Public Property OtpremniceStorno As Boolean
        Get
            Return _OtpremniceStorno
        End Get
        Set(value As Boolean)
            _OtpremniceStorno = value
            NotifyPropertyChanged("OtpremniceStorno")
        End Set
    End Property

    Private _OtpremniceIspis As Boolean
    <CategoryAttribute("Otpremnice")>
    <DisplayName("Ispis, izvoz i slanje na mail")>
    Public Property OtpremniceIspis As Boolean
        Get
            Return _OtpremniceIspis
        End Get
        Set(value As Boolean)
            _OtpremniceIspis = value
            NotifyPropertyChanged("OtpremniceIspis")
        End Set
    End Property

    Private _OtpremniceRenumeracija As Boolean
    <CategoryAttribute("Otpremnice")>
    <DisplayName("Renumeracija")>
    Public Property OtpremniceRenumeracija As Boolean
        Get
            Return _OtpremniceRenumeracija
        End Get
        Set(value As Boolean)
            _OtpremniceRenumeracija = value
            NotifyPropertyChanged("OtpremniceRenumeracija")
        End Set
    End Property

    Private _OtpremnicePredlozak As Boolean
    <CategoryAttribute("Otpremnice")>
    <DisplayName("Predložak za ispis")>
    Public Property OtpremnicePredlozak As Boolean
        Get
            Return _OtpremnicePredlozak
        End Get
        Set(value As Boolean)
            _OtpremnicePredlozak = value
            NotifyPropertyChanged("OtpremnicePredlozak")
        End Set
    End Property


    Private _OtpremniceVidiSve As Boolean
    <CategoryAttribute("Otpremnice")>
    <DisplayName("Vidi dokumente svih operatera")>
    Public Property OtpremniceVidiSve As Boolean
        Get
            Return _OtpremniceVidiSve
        End Get
        Set(value As Boolean)
            _OtpremniceVidiSve = value
            NotifyPropertyChanged("OtpremniceVidiSve")
        End Set
    End Property

    Private _OtpremnicePrenos As Boolean
    ''' <summary>
    ''' OtpremnicePrenos is separate from RacuniUnos. Its label names carrying a delivery note into
    ''' an outgoing invoice, and as far as this object records rights, granting it does not grant
    ''' invoice entry as well.
    ''' </summary>
    <CategoryAttribute("Otpremnice")>
    <DisplayName("Prenos otpremnice u izlazni račun")>
    Public Property OtpremnicePrenos As Boolean
        Get
            Return _OtpremnicePrenos
        End Get
        Set(value As Boolean)
            _OtpremnicePrenos = value
            NotifyPropertyChanged("OtpremnicePrenos")
        End Set
    End Property

#End Region

#Region "Narudžbenice"

    Private _Narudzbenice As Boolean
    ''' <summary>
    ''' The category text uses "ž", while the property name spells it "z". The grid header and the
    ''' code name therefore differ by that one letter.
    ''' </summary>
    <CategoryAttribute("Narudžbenice")>
    Public Property Narudzbenice As Boolean
        Get
            Return _Narudzbenice
        End Get
        Set(value As Boolean)
            _Narudzbenice = value
            NotifyPropertyChanged("Narudzbenice")
        End Set
    End Property

    Private _NarudzbeniceUnos As Boolean
    <CategoryAttribute("Narudžbenice")>
    <DisplayName("Unos")>
    Public Property NarudzbeniceUnos As Boolean
        Get
            Return _NarudzbeniceUnos
        End Get
        Set(value As Boolean)
            _NarudzbeniceUnos = value
            NotifyPropertyChanged("NarudzbeniceUnos")
        End Set
    End Property


    Private _NarudzbenicePromjena As Boolean
    <CategoryAttribute("Narudžbenice")>
    <DisplayName("Promjena")>
    Public Property NarudzbenicePromjena As Boolean
        Get
            Return _NarudzbenicePromjena
        End Get
        Set(value As Boolean)
            _NarudzbenicePromjena = value
            NotifyPropertyChanged("NarudzbenicePromjena")
        End Set
    End Property

    Private _NarudzbeniceBrisanje As Boolean
    <CategoryAttribute("Narudžbenice")>
    <DisplayName("Brisanje")>
    Public Property NarudzbeniceBrisanje As Boolean
        Get
            Return _NarudzbeniceBrisanje
        End Get
        Set(value As Boolean)
            _NarudzbeniceBrisanje = value
            NotifyPropertyChanged("NarudzbeniceBrisanje")
        End Set
    End Property

    Private _NarudzbeniceStorno As Boolean
    <CategoryAttribute("Narudžbenice")>
    <DisplayName("Storno")>
    Public Property NarudzbeniceStorno As Boolean
        Get
            Return _NarudzbeniceStorno
        End Get
        Set(value As Boolean)
            _NarudzbeniceStorno = value
            NotifyPropertyChanged("NarudzbeniceStorno")
        End Set
    End Property

    Private _NarudzbeniceIspis As Boolean
    ''' <summary>
    ''' The print row of this module reads "Ispis i mail", not the longer "Ispis, izvoz i slanje na
    ''' mail" used elsewhere. The label differs, but the Boolean behaves the same way as the other
    ''' print flags.
    ''' </summary>
    <CategoryAttribute("Narudžbenice")>
    <DisplayName("Ispis i mail")>
    Public Property NarudzbeniceIspis As Boolean
        Get
            Return _NarudzbeniceIspis
        End Get
        Set(value As Boolean)
            _NarudzbeniceIspis = value
            NotifyPropertyChanged("NarudzbeniceIspis")
        End Set
    End Property

    Private _NarudzbeniceRenumeracija As Boolean
    <CategoryAttribute("Narudžbenice")>
    <DisplayName("Renumeracija")>
    Public Property NarudzbeniceRenumeracija As Boolean
        Get
            Return _NarudzbeniceRenumeracija
        End Get
        Set(value As Boolean)
            _NarudzbeniceRenumeracija = value
            NotifyPropertyChanged("NarudzbeniceRenumeracija")
        End Set
    End Property

    Private _NarudzbenicePredlozak As Boolean
    <CategoryAttribute("Narudžbenice")>
    <DisplayName("Predložak za ispis")>
    Public Property NarudzbenicePredlozak As Boolean
        Get
            Return _NarudzbenicePredlozak
        End Get
        Set(value As Boolean)
            _NarudzbenicePredlozak = value
            NotifyPropertyChanged("NarudzbenicePredlozak")
        End Set
    End Property


    Private _NarudzbeniceVidiSve As Boolean
    <CategoryAttribute("Narudžbenice")>
    <DisplayName("Vidi dokumente svih operatera")>
    Public Property NarudzbeniceVidiSve As Boolean
        Get
            Return _NarudzbeniceVidiSve
        End Get
        Set(value As Boolean)
            _NarudzbeniceVidiSve = value
            NotifyPropertyChanged("NarudzbeniceVidiSve")
        End Set
    End Property

    Private _NarudzbenicePrenos As Boolean
    ''' <summary>
    ''' The label here is just "Prenos", with no target document named, unlike OtpremnicePrenos. The
    ''' category header is the only visible context for what is carried over.
    ''' </summary>
    <CategoryAttribute("Narudžbenice")>
    <DisplayName("Prenos")>
    Public Property NarudzbenicePrenos As Boolean
        Get
            Return _NarudzbenicePrenos
        End Get
        Set(value As Boolean)
            _NarudzbenicePrenos = value
            NotifyPropertyChanged("NarudzbenicePrenos")
        End Set
    End Property

#End Region

#Region "KALKULACIJE"


    ''' <summary>
    ''' The Kalkulacije flags appear in the grid under the "Ulazni računi" category, not under their
    ''' property names' prefix. Anyone searching the grid should look for that label.
    ''' </summary>
    Private _Kalkulacije As Boolean
    <CategoryAttribute("Ulazni računi")>
    Public Property Kalkulacije As Boolean
        Get
            Return _Kalkulacije
        End Get
        Set(value As Boolean)
            ' Example: KalkulacijeUnos = True under Kalkulacije = False is a valid stored state.
            ' The grid shows both rows under "Ulazni računi", each with its own checkbox value.
            _Kalkulacije = value
            NotifyPropertyChanged("Kalkulacije")
        End Set
    End Property

    Private _KalkulacijeUnos As Boolean
    <CategoryAttribute("Ulazni računi")>
    <DisplayName("Unos")>
    Public Property KalkulacijeUnos As Boolean
        Get
            Return _KalkulacijeUnos
        End Get
        Set(value As Boolean)
            _KalkulacijeUnos = value
            NotifyPropertyChanged("KalkulacijeUnos")
        End Set
    End Property


    Private _KalkulacijePromjena As Boolean
    <CategoryAttribute("Ulazni računi")>
    <DisplayName("Promjena")>
    Public Property KalkulacijePromjena As Boolean
        Get
            Return _KalkulacijePromjena
        End Get
        Set(value As Boolean)
            _KalkulacijePromjena = value
            NotifyPropertyChanged("KalkulacijePromjena")
        End Set
    End Property


    Private _KalkulacijeBrisanje As Boolean
    <CategoryAttribute("Ulazni računi")>
    <DisplayName("Brisanje")>
    Public Property KalkulacijeBrisanje As Boolean
        Get
            Return _KalkulacijeBrisanje
        End Get
        Set(value As Boolean)
            _KalkulacijeBrisanje = value
            NotifyPropertyChanged("KalkulacijeBrisanje")
        End Set
    End Property

    Private _KalkulacijeStorno As Boolean
    <CategoryAttribute("Ulazni računi")>
    <DisplayName("Storno")>
    Public Property KalkulacijeStorno As Boolean
        Get
            Return _KalkulacijeStorno
        End Get
        Set(value As Boolean)
            _KalkulacijeStorno = value
            NotifyPropertyChanged("KalkulacijeStorno")
        End Set
    End Property

    Private _KalkulacijeIspis As Boolean
    <CategoryAttribute("Ulazni računi")>
    <DisplayName("Ispis, izvoz i slanje na mail")>
    Public Property KalkulacijeIspis As Boolean
        Get
            Return _KalkulacijeIspis
        End Get
        Set(value As Boolean)
            _KalkulacijeIspis = value
            NotifyPropertyChanged("KalkulacijeIspis")
        End Set
    End Property

    Private _KalkulacijeRenumeracija As Boolean
    <CategoryAttribute("Ulazni računi")>
    <DisplayName("Renumeracija")>
    Public Property KalkulacijeRenumeracija As Boolean
        Get
            Return _KalkulacijeRenumeracija
        End Get
        Set(value As Boolean)
            _KalkulacijeRenumeracija = value
            NotifyPropertyChanged("KalkulacijeRenumeracija")
        End Set
    End Property

    Private _KalkulacijeVidiSve As Boolean
    <CategoryAttribute("Ulazni računi")>
    <DisplayName("Vidi dokumente svih operatera")>
    Public Property KalkulacijeVidiSve As Boolean
        Get
            Return _KalkulacijeVidiSve
        End Get
        Set(value As Boolean)
            _KalkulacijeVidiSve = value
            NotifyPropertyChanged("KalkulacijeVidiSve")
        End Set
    End Property

    Private _KalkulacijePrenos As Boolean
    ''' <summary>
    ''' KalkulacijePrenos is labelled "Prenos", like NarudzbenicePrenos, but it sits in a different
    ''' category. The two rows differ only by their group headers.
    ''' </summary>
    <CategoryAttribute("Ulazni računi")>
    <DisplayName("Prenos")>
    Public Property KalkulacijePrenos As Boolean
        Get
            Return _KalkulacijePrenos
        End Get
        Set(value As Boolean)
            _KalkulacijePrenos = value
            NotifyPropertyChanged("KalkulacijePrenos")
        End Set
    End Property
#End Region

#Region "Dostavnice dobavljaca"

    ''' <summary>
    ''' Prenos flags, such as DostavniceDobavljacaPrenos, are separate from Unos. Carrying a
    ''' document into an invoice has its own switch.
    ''' </summary>
    Private _DostavniceDobavljaca As Boolean
    ''' <summary>
    ''' The category text spells "dobavljača" with "č", and every flag in this group must repeat it
    ''' exactly. The property names use plain letters throughout.
    ''' </summary>
    <CategoryAttribute("Dostavnice dobavljača")>
    Public Property DostavniceDobavljaca As Boolean
        Get
            Return _DostavniceDobavljaca
        End Get
        Set(value As Boolean)
            _DostavniceDobavljaca = value
            NotifyPropertyChanged("DostavniceDobavljaca")
        End Set
    End Property

    Private _DostavniceDobavljacaUnos As Boolean
    <CategoryAttribute("Dostavnice dobavljača")>
    <DisplayName("Unos")>
    Public Property DostavniceDobavljacaUnos As Boolean
        Get
            Return _DostavniceDobavljacaUnos
        End Get
        Set(value As Boolean)
            _DostavniceDobavljacaUnos = value
            NotifyPropertyChanged("DostavniceDobavljacaUnos")
        End Set
    End Property


    Private _DostavniceDobavljacaPromjena As Boolean
    <CategoryAttribute("Dostavnice dobavljača")>
    <DisplayName("Promjena")>
    Public Property DostavniceDobavljacaPromjena As Boolean
        Get
            Return _DostavniceDobavljacaPromjena
        End Get
        Set(value As Boolean)
            _DostavniceDobavljacaPromjena = value
            NotifyPropertyChanged("DostavniceDobavljacaPromjena")
        End Set
    End Property

    Private _DostavniceDobavljacaBrisanje As Boolean
    <CategoryAttribute("Dostavnice dobavljača")>
    <DisplayName("Brisanje")>
    Public Property DostavniceDobavljacaBrisanje As Boolean
        Get
            Return _DostavniceDobavljacaBrisanje
        End Get
        Set(value As Boolean)
            _DostavniceDobavljacaBrisanje = value
            NotifyPropertyChanged("DostavniceDobavljacaBrisanje")
        End Set
    End Property

    Private _DostavniceDobavljacaStorno As Boolean
    <CategoryAttribute("Dostavnice dobavljača")>
    <DisplayName("Storno")>
    Public Property DostavniceDobavljacaStorno As Boolean
        Get
            Return _DostavniceDobavljacaStorno
        End Get
        Set(value As Boolean)
            _DostavniceDobavljacaStorno = value
            NotifyPropertyChanged("DostavniceDobavljacaStorno")
        End Set
    End Property

    Private _DostavniceDobavljacaIspis As Boolean
    <CategoryAttribute("Dostavnice dobavljača")>
    <DisplayName("Ispis, izvoz i slanje na mail")>
    Public Property DostavniceDobavljacaIspis As Boolean
        Get
            Return _DostavniceDobavljacaIspis
        End Get
        Set(value As Boolean)
            _DostavniceDobavljacaIspis = value
            NotifyPropertyChanged("DostavniceDobavljacaIspis")
        End Set
    End Property

    Private _DostavniceDobavljacaRenumeracija As Boolean
    <CategoryAttribute("Dostavnice dobavljača")>
    <DisplayName("Renumeracija")>
    Public Property DostavniceDobavljacaRenumeracija As Boolean
        Get
            Return _DostavniceDobavljacaRenumeracija
        End Get
        Set(value As Boolean)
            _DostavniceDobavljacaRenumeracija = value
            NotifyPropertyChanged("DostavniceDobavljacaRenumeracija")
        End Set
    End Property


    Private _DostavniceDobavljacaVidiSve As Boolean
    <CategoryAttribute("Dostavnice dobavljača")>
    <DisplayName("Vidi dokumente svih operatera")>
    Public Property DostavniceDobavljacaVidiSve As Boolean
        Get
            Return _DostavniceDobavljacaVidiSve
        End Get
        Set(value As Boolean)
            _DostavniceDobavljacaVidiSve = value
            NotifyPropertyChanged("DostavniceDobavljacaVidiSve")
        End Set
    End Property


    Private _DostavniceDobavljacaPrenos As Boolean
    ''' <summary>
    ''' The label names the incoming invoice as the target. OtpremnicePrenos and
    ''' ServisneOtpremnicePrenos name the outgoing one, and all three are independent fields.
    ''' </summary>
    <CategoryAttribute("Dostavnice dobavljača")>
    <DisplayName("Prenos u ulazni račun")>
    Public Property DostavniceDobavljacaPrenos As Boolean
        Get
            Return _DostavniceDobavljacaPrenos
        End Get
        Set(value As Boolean)
            _DostavniceDobavljacaPrenos = value
            NotifyPropertyChanged("DostavniceDobavljacaPrenos")
        End Set
    End Property
#End Region

#Region "Odobrenja kupcima i povraćaj dobavljaču"

    ''' <summary>
    ''' Odobrenja and its action flags appear under "Povratnice kupaca i odobrenja".
    ''' PovratniceDobavljacu, below in the same region, opens a different category, so the two show
    ''' as separate groups.
    ''' </summary>
    Private _Odobrenja As Boolean
    ''' <summary>
    ''' Every Odobrenja flag must repeat this category text exactly to stay in one group with its
    ''' head flag.
    ''' </summary>
    <CategoryAttribute("Povratnice kupaca i odobrenja")>
    Public Property Odobrenja As Boolean
        Get
            Return _Odobrenja
        End Get
        Set(value As Boolean)
            _Odobrenja = value
            NotifyPropertyChanged("Odobrenja")
        End Set
    End Property

    Private _OdobrenjaUnos As Boolean
    <CategoryAttribute("Povratnice kupaca i odobrenja")>
    <DisplayName("Unos")>
    Public Property OdobrenjaUnos As Boolean
        Get
            Return _OdobrenjaUnos
        End Get
        Set(value As Boolean)
            _OdobrenjaUnos = value
            NotifyPropertyChanged("OdobrenjaUnos")
        End Set
    End Property


    Private _OdobrenjaPromjena As Boolean
    <CategoryAttribute("Povratnice kupaca i odobrenja")>
    <DisplayName("Promjena")>
    Public Property OdobrenjaPromjena As Boolean
        Get
            Return _OdobrenjaPromjena
        End Get
        Set(value As Boolean)
            _OdobrenjaPromjena = value
            NotifyPropertyChanged("OdobrenjaPromjena")
        End Set
    End Property

    ''' <summary>
    ''' This row is labelled "Briši", where the other modules use "Brisanje". The property name
    ''' still follows the Brisanje pattern.
    ''' </summary>
    Private _OdobrenjaBrisanje As Boolean
    <CategoryAttribute("Povratnice kupaca i odobrenja")>
    <DisplayName("Briši")>
    Public Property OdobrenjaBrisanje As Boolean
        Get
            Return _OdobrenjaBrisanje
        End Get
        Set(value As Boolean)
            _OdobrenjaBrisanje = value
            NotifyPropertyChanged("OdobrenjaBrisanje")
        End Set
    End Property

    Private _OdobrenjaStorno As Boolean
    <CategoryAttribute("Povratnice kupaca i odobrenja")>
    <DisplayName("Storno")>
    Public Property OdobrenjaStorno As Boolean
        Get
            Return _OdobrenjaStorno
        End Get
        Set(value As Boolean)
            _OdobrenjaStorno = value
            NotifyPropertyChanged("OdobrenjaStorno")
        End Set
    End Property

    Private _OdobrenjaIspis As Boolean
    <CategoryAttribute("Povratnice kupaca i odobrenja")>
    <DisplayName("Ispis, izvoz i slanje na mail")>
    Public Property OdobrenjaIspis As Boolean
        Get
            Return _OdobrenjaIspis
        End Get
        Set(value As Boolean)
            _OdobrenjaIspis = value
            NotifyPropertyChanged("OdobrenjaIspis")
        End Set
    End Property

    Private _OdobrenjaRenumeracija As Boolean
    <CategoryAttribute("Povratnice kupaca i odobrenja")>
    <DisplayName("Renumeracija")>
    Public Property OdobrenjaRenumeracija As Boolean
        Get
            Return _OdobrenjaRenumeracija
        End Get
        Set(value As Boolean)
            _OdobrenjaRenumeracija = value
            NotifyPropertyChanged("OdobrenjaRenumeracija")
        End Set
    End Property

    Private _OdobrenjaVidiSve As Boolean
    ''' <summary>
    ''' OdobrenjaVidiSve is the last Odobrenja flag. The next property starts the "Povratnice
    ''' dobavljaču" category, even though the #Region is the same.
    ''' </summary>
    <CategoryAttribute("Povratnice kupaca i odobrenja")>
    <DisplayName("Vidi dokumente svih operatera")>
    Public Property OdobrenjaVidiSve As Boolean
        Get
            Return _OdobrenjaVidiSve
        End Get
        Set(value As Boolean)
            _OdobrenjaVidiSve = value
            NotifyPropertyChanged("OdobrenjaVidiSve")
        End Set
    End Property

    Private _PovratniceDobavljacu As Boolean
    ''' <summary>
    ''' The category text ends in "dobavljaču" with a diacritic. The #Region title above is not
    ''' shown anywhere in the grid, so only this attribute decides the header.
    ''' </summary>
    <CategoryAttribute("Povratnice dobavljaču")>
    Public Property PovratniceDobavljacu As Boolean
        Get
            Return _PovratniceDobavljacu
        End Get
        Set(value As Boolean)
            _PovratniceDobavljacu = value
            NotifyPropertyChanged("PovratniceDobavljacu")
        End Set
    End Property

    Private _PovratniceDobavljacuUnos As Boolean
    <CategoryAttribute("Povratnice dobavljaču")>
    <DisplayName("Unos")>
    Public Property PovratniceDobavljacuUnos As Boolean
        Get
            Return _PovratniceDobavljacuUnos
        End Get
        Set(value As Boolean)
            _PovratniceDobavljacuUnos = value
            NotifyPropertyChanged("PovratniceDobavljacuUnos")
        End Set
    End Property


    Private _PovratniceDobavljacuPromjena As Boolean
    <CategoryAttribute("Povratnice dobavljaču")>
    <DisplayName("Promjena")>
    Public Property PovratniceDobavljacuPromjena As Boolean
        Get
            Return _PovratniceDobavljacuPromjena
        End Get
        Set(value As Boolean)
            _PovratniceDobavljacuPromjena = value
            NotifyPropertyChanged("PovratniceDobavljacuPromjena")
        End Set
    End Property

    Private _PovratniceDobavljacuBrisanje As Boolean
    ''' <summary>
    ''' This row is labelled "Brisanje", while OdobrenjaBrisanje in the previous group reads
    ''' "Briši". The two labels differ, but the behaviour of both flags is identical.
    ''' </summary>
    <CategoryAttribute("Povratnice dobavljaču")>
    <DisplayName("Brisanje")>
    Public Property PovratniceDobavljacuBrisanje As Boolean
        Get
            Return _PovratniceDobavljacuBrisanje
        End Get
        Set(value As Boolean)
            _PovratniceDobavljacuBrisanje = value
            NotifyPropertyChanged("PovratniceDobavljacuBrisanje")
        End Set
    End Property

    Private _PovratniceDobavljacuStorno As Boolean
    <CategoryAttribute("Povratnice dobavljaču")>
    <DisplayName("Storno")>
    Public Property PovratniceDobavljacuStorno As Boolean
        Get
            Return _PovratniceDobavljacuStorno
        End Get
        Set(value As Boolean)
            _PovratniceDobavljacuStorno = value
            NotifyPropertyChanged("PovratniceDobavljacuStorno")
        End Set
    End Property

    Private _PovratniceDobavljacuIspis As Boolean
    <CategoryAttribute("Povratnice dobavljaču")>
    <DisplayName("Ispis, izvoz i slanje na mail")>
    Public Property PovratniceDobavljacuIspis As Boolean
        Get
            Return _PovratniceDobavljacuIspis
        End Get
        Set(value As Boolean)
            _PovratniceDobavljacuIspis = value
            NotifyPropertyChanged("PovratniceDobavljacuIspis")
        End Set
    End Property

    Private _PovratniceDobavljacuRenumeracija As Boolean
    <CategoryAttribute("Povratnice dobavljaču")>
    <DisplayName("Renumeracija")>
    Public Property PovratniceDobavljacuRenumeracija As Boolean
        Get
            Return _PovratniceDobavljacuRenumeracija
        End Get
        Set(value As Boolean)
            _PovratniceDobavljacuRenumeracija = value
            NotifyPropertyChanged("PovratniceDobavljacuRenumeracija")
        End Set
    End Property

    Private _PovratniceDobavljacuVidiSve As Boolean
    <CategoryAttribute("Povratnice dobavljaču")>
    <DisplayName("Vidi dokumente svih operatera")>
    Public Property PovratniceDobavljacuVidiSve As Boolean
        Get
            Return _PovratniceDobavljacuVidiSve
        End Get
        Set(value As Boolean)
            _PovratniceDobavljacuVidiSve = value
            NotifyPropertyChanged("PovratniceDobavljacuVidiSve")
        End Set
    End Property

#End Region


#Region "Artikli"

    Private _Artikli As Boolean
    ''' <summary>
    ''' Artikli is the head flag of the articles group. Like the other head flags, setting it writes
    ''' only _Artikli and raises one event.
    ''' </summary>
    <CategoryAttribute("Artikli")>
    Public Property Artikli As Boolean
        Get
            Return _Artikli
        End Get
        Set(value As Boolean)
            _Artikli = value
            NotifyPropertyChanged("Artikli")
        End Set
    End Property

    Private _ArtikliUnos As Boolean
    <CategoryAttribute("Artikli")>
    <DisplayName("Unos")>
    Public Property ArtikliUnos As Boolean
        Get
            Return _ArtikliUnos
        End Get
        Set(value As Boolean)
            _ArtikliUnos = value
            NotifyPropertyChanged("ArtikliUnos")
        End Set
    End Property


    Private _ArtikliPromjena As Boolean
    <CategoryAttribute("Artikli")>
    <DisplayName("Promjena")>
    Public Property ArtikliPromjena As Boolean
        Get
            Return _ArtikliPromjena
        End Get
        Set(value As Boolean)
            _ArtikliPromjena = value
            NotifyPropertyChanged("ArtikliPromjena")
        End Set
    End Property

    Private _ArtikliBrisanje As Boolean
    <CategoryAttribute("Artikli")>
    <DisplayName("Brisanje")>
    Public Property ArtikliBrisanje As Boolean
        Get
            Return _ArtikliBrisanje
        End Get
        Set(value As Boolean)
            _ArtikliBrisanje = value
            NotifyPropertyChanged("ArtikliBrisanje")
        End Set
    End Property

    Private _ArtikliRekapitulacija As Boolean
    ''' <summary>
    ''' ArtikliRekapitulacija is an action right of its own. It is stored apart from the report
    ''' flags in "Izvještaji", although its label also describes a summary of goods.
    ''' </summary>
    <CategoryAttribute("Artikli")>
    <DisplayName("Rekapitulacija količine robe")>
    Public Property ArtikliRekapitulacija As Boolean
        Get
            Return _ArtikliRekapitulacija
        End Get
        Set(value As Boolean)
            _ArtikliRekapitulacija = value
            NotifyPropertyChanged("ArtikliRekapitulacija")
        End Set
    End Property


    Private _ArtikliIspis As Boolean
    ''' <summary>
    ''' The label is "Ispis popisa artikala", a print of the article list. PartneriIspis uses the
    ''' shorter "Ispis popisa"; both are separate from the document print flags.
    ''' </summary>
    <CategoryAttribute("Artikli")>
    <DisplayName("Ispis popisa artikala")>
    Public Property ArtikliIspis As Boolean
        Get
            Return _ArtikliIspis
        End Get
        Set(value As Boolean)
            _ArtikliIspis = value
            NotifyPropertyChanged("ArtikliIspis")
        End Set
    End Property

    Private _ArtikliPovijest As Boolean
    ''' <summary>
    ''' ArtikliPovijest can be granted without any other article flag, because its setter writes
    ''' only its own field.
    ''' </summary>
    <CategoryAttribute("Artikli")>
    <DisplayName("Povijest artikla")>
    Public Property ArtikliPovijest As Boolean
        Get
            Return _ArtikliPovijest
        End Get
        Set(value As Boolean)
            _ArtikliPovijest = value
            NotifyPropertyChanged("ArtikliPovijest")
        End Set
    End Property

#End Region

#Region "Usluge"

    Private _Usluge As Boolean
    ''' <summary>
    ''' The services group has only entry, change and delete actions besides its head flag. Nothing
    ''' here links these flags to the Artikli flags.
    ''' </summary>
    <CategoryAttribute("Usluge")>
    Public Property Usluge As Boolean
        Get
            Return _Usluge
        End Get
        Set(value As Boolean)
            _Usluge = value
            NotifyPropertyChanged("Usluge")
        End Set
    End Property

    Private _UslugeUnos As Boolean
    <CategoryAttribute("Usluge")>
    <DisplayName("Unos")>
    Public Property UslugeUnos As Boolean
        Get
            Return _UslugeUnos
        End Get
        Set(value As Boolean)
            _UslugeUnos = value
            NotifyPropertyChanged("UslugeUnos")
        End Set
    End Property


    Private _UslugePromjena As Boolean
    <CategoryAttribute("Usluge")>
    <DisplayName("Promjena")>
    Public Property UslugePromjena As Boolean
        Get
            Return _UslugePromjena
        End Get
        Set(value As Boolean)
            _UslugePromjena = value
            NotifyPropertyChanged("UslugePromjena")
        End Set
    End Property

    Private _UslugeBrisanje As Boolean
    <CategoryAttribute("Usluge")>
    <DisplayName("Brisanje")>
    Public Property UslugeBrisanje As Boolean
        Get
            Return _UslugeBrisanje
        End Get
        Set(value As Boolean)
            _UslugeBrisanje = value
            NotifyPropertyChanged("UslugeBrisanje")
        End Set
    End Property

#End Region

#Region "Partneri"

    Private _Partneri As Boolean
    <CategoryAttribute("Partneri")>
    Public Property Partneri As Boolean
        Get
            Return _Partneri
        End Get
        Set(value As Boolean)
            _Partneri = value
            NotifyPropertyChanged("Partneri")
        End Set
    End Property

    Private _PartneriUnos As Boolean
    <CategoryAttribute("Partneri")>
    <DisplayName("Unos")>
    Public Property PartneriUnos As Boolean
        Get
            Return _PartneriUnos
        End Get
        Set(value As Boolean)
            _PartneriUnos = value
            NotifyPropertyChanged("PartneriUnos")
        End Set
    End Property

    Private _PartneriPromjena As Boolean
    <CategoryAttribute("Partneri")>
    <DisplayName("Promjena")>
    Public Property PartneriPromjena As Boolean
        Get
            Return _PartneriPromjena
        End Get
        Set(value As Boolean)
            _PartneriPromjena = value
            NotifyPropertyChanged("PartneriPromjena")
        End Set
    End Property

    Private _PartneriBrisanje As Boolean
    <CategoryAttribute("Partneri")>
    <DisplayName("Brisanje")>
    Public Property PartneriBrisanje As Boolean
        Get
            Return _PartneriBrisanje
        End Get
        Set(value As Boolean)
            _PartneriBrisanje = value
            NotifyPropertyChanged("PartneriBrisanje")
        End Set
    End Property

    Private _PartneriPopust As Boolean
    ''' <summary>
    ''' PartneriPopust, labelled "Popust po kupcu", is independent of RacuniOdobrenje. A discount
    ''' right on partners does not grant discount approvals on invoices.
    ''' </summary>
    <CategoryAttribute("Partneri")>
    <DisplayName("Popust po kupcu")>
    Public Property PartneriPopust As Boolean
        Get
            Return _PartneriPopust
        End Get
        Set(value As Boolean)
            _PartneriPopust = value
            NotifyPropertyChanged("PartneriPopust")
        End Set
    End Property


    Private _PartneriIspis As Boolean
    ''' <summary>
    ''' PartneriIspis ends the Partneri group. Its label "Ispis popisa" is shorter than
    ''' ArtikliIspis's label, but it works the same way.
    ''' </summary>
    <CategoryAttribute("Partneri")>
    <DisplayName("Ispis popisa")>
    Public Property PartneriIspis As Boolean
        Get
            Return _PartneriIspis
        End Get
        Set(value As Boolean)
            _PartneriIspis = value
            NotifyPropertyChanged("PartneriIspis")
        End Set
    End Property

#End Region

#Region "Servis"


    ''' <summary>
    ''' Servis holds several sub-modules in one category. Each sub-module has a head flag labelled
    ''' by its DisplayName, and action flags that reuse the same DisplayName.
    ''' </summary>
    Private _Servis As Boolean
    ''' <summary>
    ''' Every flag in the Servis region repeats the "Servis" category text, so sub-modules are told
    ''' apart only by DisplayName and Description, not by group.
    ''' </summary>
    <CategoryAttribute("Servis")>
    Public Property Servis As Boolean
        Get
            Return _Servis
        End Get
        Set(value As Boolean)
            _Servis = value
            NotifyPropertyChanged("Servis")
        End Set
    End Property

    Private _ServisnoSkladiste As Boolean
    ''' <summary>
    ''' Its row reads "Servisno skladište" and sits in the Servis group next to the sub-module head
    ''' rows. No action rows here share its label.
    ''' </summary>
    <CategoryAttribute("Servis")>
    <DisplayName("Servisno skladište")>
    Public Property ServisnoSkladiste As Boolean
        Get
            Return _ServisnoSkladiste
        End Get
        Set(value As Boolean)
            _ServisnoSkladiste = value
            NotifyPropertyChanged("ServisnoSkladiste")
        End Set
    End Property


    Private _ServisPeriodicni As Boolean
    ''' <summary>
    ''' ServisPeriodicni is labelled "Periodični servis" and has no Description. Its help pane text
    ''' therefore stays empty when the row is selected.
    ''' </summary>
    <CategoryAttribute("Servis")>
    <DisplayName("Periodični servis")>
    Public Property ServisPeriodicni As Boolean
        Get
            Return _ServisPeriodicni
        End Get
        Set(value As Boolean)
            _ServisPeriodicni = value
            NotifyPropertyChanged("ServisPeriodicni")
        End Set
    End Property


    Private _ServisnePrimke As Boolean
    ''' <summary>
    ''' This head row has no Description, so the help pane shows nothing under its label. The action
    ''' rows below carry the same label plus a Description, which is the only visible way to tell
    ''' them apart.
    ''' </summary>
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne primke")>
    Public Property ServisnePrimke As Boolean
        Get
            Return _ServisnePrimke
        End Get
        Set(value As Boolean)
            _ServisnePrimke = value
            NotifyPropertyChanged("ServisnePrimke")
        End Set
    End Property

    ''' <summary>
    ''' This row has the same DisplayName as ServisnePrimke, so the two rows carry the same label.
    ''' Only the Description text, shown in the grid's help pane when the row is selected, names the
    ''' action.
    ''' </summary>
    Private _ServisnePrimkeUnos As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne primke")>
    <Description("Unos")>
    Public Property ServisnePrimkeUnos As Boolean
        Get
            Return _ServisnePrimkeUnos
        End Get
        Set(value As Boolean)
            _ServisnePrimkeUnos = value
            NotifyPropertyChanged("ServisnePrimkeUnos")
        End Set
    End Property


    Private _ServisnePrimkePromjena As Boolean
    ''' <summary>
    ''' Each ServisnePrimke action row differs from its neighbours only by this Description text.
    ''' Code, on the other hand, tells them apart by property name, as in the string passed to
    ''' NotifyPropertyChanged.
    ''' </summary>
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne primke")>
    <Description("Promjena")>
    Public Property ServisnePrimkePromjena As Boolean
        Get
            Return _ServisnePrimkePromjena
        End Get
        Set(value As Boolean)
            _ServisnePrimkePromjena = value
            NotifyPropertyChanged("ServisnePrimkePromjena")
        End Set
    End Property

    Private _ServisnePrimkeBrisanje As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne primke")>
    <Description("Brisanje")>
    Public Property ServisnePrimkeBrisanje As Boolean
        Get
            Return _ServisnePrimkeBrisanje
        End Get
        Set(value As Boolean)
            _ServisnePrimkeBrisanje = value
            NotifyPropertyChanged("ServisnePrimkeBrisanje")
        End Set
    End Property

    Private _ServisnePrimkeStorno As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne primke")>
    <Description("Storno")>
    Public Property ServisnePrimkeStorno As Boolean
        Get
            Return _ServisnePrimkeStorno
        End Get
        Set(value As Boolean)
            _ServisnePrimkeStorno = value
            NotifyPropertyChanged("ServisnePrimkeStorno")
        End Set
    End Property

    Private _ServisnePrimkeIspis As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne primke")>
    <Description("Ispis, izvoz i slanje na mail")>
    Public Property ServisnePrimkeIspis As Boolean
        Get
            Return _ServisnePrimkeIspis
        End Get
        Set(value As Boolean)
            _ServisnePrimkeIspis = value
            NotifyPropertyChanged("ServisnePrimkeIspis")
        End Set
    End Property

    Private _ServisnePrimkeRenumeracija As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne primke")>
    <Description("Renumeracija")>
    Public Property ServisnePrimkeRenumeracija As Boolean
        Get
            Return _ServisnePrimkeRenumeracija
        End Get
        Set(value As Boolean)
            _ServisnePrimkeRenumeracija = value
            NotifyPropertyChanged("ServisnePrimkeRenumeracija")
        End Set
    End Property

    Private _ServisnePrimkePredlozak As Boolean
    ''' <summary>
    ''' The Description "Predložak ispisa" matches RacuniPredlozak's label, not the "Predložak za
    ''' ispis" used by offers and delivery notes.
    ''' </summary>
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne primke")>
    <Description("Predložak ispisa")>
    Public Property ServisnePrimkePredlozak As Boolean
        Get
            Return _ServisnePrimkePredlozak
        End Get
        Set(value As Boolean)
            _ServisnePrimkePredlozak = value
            NotifyPropertyChanged("ServisnePrimkePredlozak")
        End Set
    End Property

    Private _ServisnePrimkeVidiSve As Boolean
    ''' <summary>
    ''' ServisnePrimkeVidiSve covers service intake documents only. It is separate from
    ''' ServisniRadniNalogVidiSve and ServisneOtpremniceVidiSve.
    ''' </summary>
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne primke")>
    <Description("Vidi dokumente svih operatera")>
    Public Property ServisnePrimkeVidiSve As Boolean
        Get
            Return _ServisnePrimkeVidiSve
        End Get
        Set(value As Boolean)
            _ServisnePrimkeVidiSve = value
            NotifyPropertyChanged("ServisnePrimkeVidiSve")
        End Set
    End Property

    ''' <summary>
    ''' The servisni radni nalog flags are separate from the RadniNalog group further down. The two
    ''' are not linked in this class.
    ''' </summary>
    Private _ServisniRadniNalog As Boolean
    ''' <summary>
    ''' ServisniRadniNalog and RadniNalog are stored in two different fields. Setting RadniNalog to
    ''' True leaves this flag exactly as it was.
    ''' </summary>
    <CategoryAttribute("Servis")>
    <DisplayName("Servisni radni nalog")>
    Public Property ServisniRadniNalog As Boolean
        Get
            Return _ServisniRadniNalog
        End Get
        Set(value As Boolean)
            _ServisniRadniNalog = value
            NotifyPropertyChanged("ServisniRadniNalog")
        End Set
    End Property

    ''' <summary>
    ''' As with the service intake flags, the action is named only in Description, and the row label
    ''' repeats "Servisni radni nalog".
    ''' </summary>
    Private _ServisniRadniNalogUnos As Boolean
    ''' <summary>
    ''' This row, like its siblings below, is labelled "Servisni radni nalog". The action shows only
    ''' in the help pane when the row is selected.
    ''' </summary>
    <CategoryAttribute("Servis")>
    <DisplayName("Servisni radni nalog")>
    <Description("Unos")>
    Public Property ServisniRadniNalogUnos As Boolean
        Get
            Return _ServisniRadniNalogUnos
        End Get
        Set(value As Boolean)
            _ServisniRadniNalogUnos = value
            NotifyPropertyChanged("ServisniRadniNalogUnos")
        End Set
    End Property

    Private _ServisniRadniNalogPromjena As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisni radni nalog")>
    <Description("Promjena")>
    Public Property ServisniRadniNalogPromjena As Boolean
        Get
            Return _ServisniRadniNalogPromjena
        End Get
        Set(value As Boolean)
            _ServisniRadniNalogPromjena = value
            NotifyPropertyChanged("ServisniRadniNalogPromjena")
        End Set
    End Property

    Private _ServisniRadniNalogBrisanje As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisni radni nalog")>
    <Description("Brisanje")>
    Public Property ServisniRadniNalogBrisanje As Boolean
        Get
            Return _ServisniRadniNalogBrisanje
        End Get
        Set(value As Boolean)
            _ServisniRadniNalogBrisanje = value
            NotifyPropertyChanged("ServisniRadniNalogBrisanje")
        End Set
    End Property

    Private _ServisniRadniNalogStorno As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisni radni nalog")>
    <Description("Storno")>
    Public Property ServisniRadniNalogStorno As Boolean
        Get
            Return _ServisniRadniNalogStorno
        End Get
        Set(value As Boolean)
            _ServisniRadniNalogStorno = value
            NotifyPropertyChanged("ServisniRadniNalogStorno")
        End Set
    End Property

    Private _ServisniRadniNalogIspis As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisni radni nalog")>
    <Description("Ispis, izvoz i slanje na mail")>
    Public Property ServisniRadniNalogIspis As Boolean
        Get
            Return _ServisniRadniNalogIspis
        End Get
        Set(value As Boolean)
            _ServisniRadniNalogIspis = value
            NotifyPropertyChanged("ServisniRadniNalogIspis")
        End Set
    End Property

    Private _ServisniRadniNalogPredlozak As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisni radni nalog")>
    <Description("Predložak ispisa")>
    Public Property ServisniRadniNalogPredlozak As Boolean
        Get
            Return _ServisniRadniNalogPredlozak
        End Get
        Set(value As Boolean)
            _ServisniRadniNalogPredlozak = value
            NotifyPropertyChanged("ServisniRadniNalogPredlozak")
        End Set
    End Property

    Private _ServisniRadniNalogVidiSve As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisni radni nalog")>
    <Description("Vidi dokumente svih operatera")>
    Public Property ServisniRadniNalogVidiSve As Boolean
        Get
            Return _ServisniRadniNalogVidiSve
        End Get
        Set(value As Boolean)
            _ServisniRadniNalogVidiSve = value
            NotifyPropertyChanged("ServisniRadniNalogVidiSve")
        End Set
    End Property

    ''' <summary>
    ''' ServisneOtpremnice and its actions follow the same shared-label pattern.
    ''' ServisneOtpremnicePrenos is the only service flag for carrying a document into an outgoing
    ''' invoice.
    ''' </summary>
    Private _ServisneOtpremnice As Boolean
    ''' <summary>
    ''' The head row here shares its DisplayName with each ServisneOtpremnice action row. The
    ''' absence of a Description is what sets it apart in the grid.
    ''' </summary>
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne otpremnice")>
    Public Property ServisneOtpremnice As Boolean
        Get
            Return _ServisneOtpremnice
        End Get
        Set(value As Boolean)
            _ServisneOtpremnice = value
            NotifyPropertyChanged("ServisneOtpremnice")
        End Set
    End Property

    Private _ServisneOtpremniceUnos As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne otpremnice")>
    <Description("Unos")>
    Public Property ServisneOtpremniceUnos As Boolean
        Get
            Return _ServisneOtpremniceUnos
        End Get
        Set(value As Boolean)
            _ServisneOtpremniceUnos = value
            NotifyPropertyChanged("ServisneOtpremniceUnos")
        End Set
    End Property

    Private _ServisneOtpremnicePromjena As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne otpremnice")>
    <Description("Promjena")>
    Public Property ServisneOtpremnicePromjena As Boolean
        Get
            Return _ServisneOtpremnicePromjena
        End Get
        Set(value As Boolean)
            _ServisneOtpremnicePromjena = value
            NotifyPropertyChanged("ServisneOtpremnicePromjena")
        End Set
    End Property

    Private _ServisneOtpremniceBrisanje As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne otpremnice")>
    <Description("Brisanje")>
    Public Property ServisneOtpremniceBrisanje As Boolean
        Get
            Return _ServisneOtpremniceBrisanje
        End Get
        Set(value As Boolean)
            _ServisneOtpremniceBrisanje = value
            NotifyPropertyChanged("ServisneOtpremniceBrisanje")
        End Set
    End Property

    Private _ServisneOtpremniceStorno As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne otpremnice")>
    <Description("Storno")>
    Public Property ServisneOtpremniceStorno As Boolean
        Get
            Return _ServisneOtpremniceStorno
        End Get
        Set(value As Boolean)
            _ServisneOtpremniceStorno = value
            NotifyPropertyChanged("ServisneOtpremniceStorno")
        End Set
    End Property

    Private _ServisneOtpremniceIspis As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne otpremnice")>
    <Description("Ispis, izvoz i slanje na mail")>
    Public Property ServisneOtpremniceIspis As Boolean
        Get
            Return _ServisneOtpremniceIspis
        End Get
        Set(value As Boolean)
            _ServisneOtpremniceIspis = value
            NotifyPropertyChanged("ServisneOtpremniceIspis")
        End Set
    End Property

    Private _ServisneOtpremnicePredlozak As Boolean
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne otpremnice")>
    <Description("Predložak ispisa")>
    Public Property ServisneOtpremnicePredlozak As Boolean
        Get
            Return _ServisneOtpremnicePredlozak
        End Get
        Set(value As Boolean)
            _ServisneOtpremnicePredlozak = value
            NotifyPropertyChanged("ServisneOtpremnicePredlozak")
        End Set
    End Property

    Private _ServisneOtpremnicePrenos As Boolean
    ''' <summary>
    ''' The Description names carrying the document into an outgoing invoice. The field is
    ''' independent of OtpremnicePrenos, which covers ordinary delivery notes.
    ''' </summary>
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne otpremnice")>
    <Description("Prenos u izlazni račun")>
    Public Property ServisneOtpremnicePrenos As Boolean
        Get
            Return _ServisneOtpremnicePrenos
        End Get
        Set(value As Boolean)
            _ServisneOtpremnicePrenos = value
            NotifyPropertyChanged("ServisneOtpremnicePrenos")
        End Set
    End Property

    Private _ServisneOtpremniceVidiSve As Boolean
    ''' <summary>
    ''' ServisneOtpremniceVidiSve is the last flag in the Servis category. The next property opens
    ''' the "Radni nalog" group.
    ''' </summary>
    <CategoryAttribute("Servis")>
    <DisplayName("Servisne otpremnice")>
    <Description("Vidi dokumente svih operatera")>
    Public Property ServisneOtpremniceVidiSve As Boolean
        Get
            Return _ServisneOtpremniceVidiSve
        End Get
        Set(value As Boolean)
            _ServisneOtpremniceVidiSve = value
            NotifyPropertyChanged("ServisneOtpremniceVidiSve")
        End Set
    End Property


#End Region

#Region "Radni nalog"

    ''' <summary>
    ''' RadniNalog is the head flag of the "Radni nalog" category.
    ''' </summary>
    Private _RadniNalog As Boolean
    ''' <summary>
    ''' RadniNalog has neither DisplayName nor Description, so its row reads "RadniNalog" and the
    ''' help pane stays empty for it.
    ''' </summary>
    <CategoryAttribute("Radni nalog")>
    Public Property RadniNalog As Boolean
        Get
            Return _RadniNalog
        End Get
        Set(value As Boolean)
            _RadniNalog = value
            NotifyPropertyChanged("RadniNalog")
        End Set
    End Property

    ''' <summary>
    ''' The RadniNalog action flags have a Description but no DisplayName, so each row is labelled
    ''' with the raw property name, such as "RadniNalogUnos".
    ''' </summary>
    Private _RadniNalogUnos As Boolean
    ''' <summary>
    ''' Adding a DisplayName here later would change only the visible label. The event string and
    ''' the names that SveFalse and SveTrue see would stay "RadniNalogUnos".
    ''' </summary>
    <CategoryAttribute("Radni nalog")>
    <Description("Unos")>
    Public Property RadniNalogUnos As Boolean
        Get
            Return _RadniNalogUnos
        End Get
        Set(value As Boolean)
            _RadniNalogUnos = value
            NotifyPropertyChanged("RadniNalogUnos")
        End Set
    End Property

    Private _RadniNalogPromjena As Boolean
    ''' <summary>
    ''' Each RadniNalog action row shows its property name as the label and the action word in the
    ''' help pane. This is the reverse of the Servis rows, where the label is shared and the name is
    ''' hidden.
    ''' </summary>
    <CategoryAttribute("Radni nalog")>
    <Description("Promjena")>
    Public Property RadniNalogPromjena As Boolean
        Get
            Return _RadniNalogPromjena
        End Get
        Set(value As Boolean)
            _RadniNalogPromjena = value
            NotifyPropertyChanged("RadniNalogPromjena")
        End Set
    End Property

    Private _RadniNalogBrisanje As Boolean
    <CategoryAttribute("Radni nalog")>
    <Description("Brisanje")>
    Public Property RadniNalogBrisanje As Boolean
        Get
            Return _RadniNalogBrisanje
        End Get
        Set(value As Boolean)
            _RadniNalogBrisanje = value
            NotifyPropertyChanged("RadniNalogBrisanje")
        End Set
    End Property

    Private _RadniNalogStorno As Boolean
    <CategoryAttribute("Radni nalog")>
    <Description("Storno")>
    Public Property RadniNalogStorno As Boolean
        Get
            Return _RadniNalogStorno
        End Get
        Set(value As Boolean)
            _RadniNalogStorno = value
            NotifyPropertyChanged("RadniNalogStorno")
        End Set
    End Property

    Private _RadniNalogIspis As Boolean
    <CategoryAttribute("Radni nalog")>
    <Description("Ispis, izvoz i slanje na mail")>
    Public Property RadniNalogIspis As Boolean
        Get
            Return _RadniNalogIspis
        End Get
        Set(value As Boolean)
            _RadniNalogIspis = value
            NotifyPropertyChanged("RadniNalogIspis")
        End Set
    End Property

    Private _RadniNalogPredlozak As Boolean
    <CategoryAttribute("Radni nalog")>
    <Description("Predložak ispisa")>
    Public Property RadniNalogPredlozak As Boolean
        Get
            Return _RadniNalogPredlozak
        End Get
        Set(value As Boolean)
            _RadniNalogPredlozak = value
            NotifyPropertyChanged("RadniNalogPredlozak")
        End Set
    End Property


    Private _RadniNalogVidiSve As Boolean
    ''' <summary>
    ''' RadniNalogVidiSve is independent of ServisniRadniNalogVidiSve. The two can hold different
    ''' values for the same operator.
    ''' </summary>
    <CategoryAttribute("Radni nalog")>
    <Description("Vidi dokumente svih operatera")>
    Public Property RadniNalogVidiSve As Boolean
        Get
            Return _RadniNalogVidiSve
        End Get
        Set(value As Boolean)
            _RadniNalogVidiSve = value
            NotifyPropertyChanged("RadniNalogVidiSve")
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Sets every flag at once from a preset. 0 turns all flags on for full rights, and 1 turns all
    ''' of them off. Any other value matches no Case, so the flags keep their current values. Each
    ''' changed flag raises its own PropertyChanged event.
    ''' </summary>
    Public Function PodesiOvlastiDefault(_OperaterOvlast As Integer) As Byte
        '_Operator_Ovlast 0 za punu administraciju, 1 za poništavanje svih opcija
        Select Case _OperaterOvlast
            ' Example: PodesiOvlastiDefault(0) runs SveTrue. Every public property whose name is
            ' not IDOperater is then set True, head flags and VidiSve flags included, and each
            ' raises PropertyChanged once.
            Case 0
                SveTrue()
            ' Example: PodesiOvlastiDefault(1) runs SveFalse. The instance ends in the same
            ' all-False state as a new one, but unlike a new instance, each property has raised
            ' PropertyChanged once on the way.
            Case 1
                SveFalse()
        End Select
    End Function

    Public Function provjeriPropertyLicenca(ByVal mLicenca As Integer) As Byte

    End Function

    ''' <summary>
    ''' Turns every public property off through reflection, so a flag added later is covered without
    ''' editing this method. Any property other than IDOperater must be a writable Boolean, or
    ''' SetValue throws when the loop reaches it. GetType returns the runtime type, so properties
    ''' added by a derived class are included too. The order in which properties are visited is not
    ''' fixed, and one PropertyChanged event is raised per property.
    ''' </summary>
    Public Function SveFalse() As Byte
        ' GetProperties with no binding flags returns only public properties. The private fields
        ' are therefore reached through the setters, which is why every change is announced to the
        ' grid.
        For Each prop As System.Reflection.PropertyInfo In Me.GetType().GetProperties
            ' Option Compare Text makes this comparison case-insensitive, so "idoperater" is
            ' skipped as well. Keep this exclusion identical in SveTrue.
            If prop.Name <> "IDOperater" Then
                ' The last argument is the index array for indexed properties. Nothing is correct
                ' only because every flag is a plain, non-indexed property.
                prop.SetValue(Me, False, Nothing)
            End If
        Next
    End Function
    ''' <summary>
    ''' Mirror of SveFalse that sets every flag to True, with the same skipped name and the same
    ''' rules. A writable non-Boolean property or a read-only property makes SetValue throw here as
    ''' well.
    ''' </summary>
    Public Function SveTrue() As Byte
        ' SveTrue repeats the loop of SveFalse line for line, and only the value passed to
        ' SetValue differs. A change to the name check or to the reflection call must therefore be
        ' made in both methods.
        For Each prop As System.Reflection.PropertyInfo In Me.GetType().GetProperties
            If prop.Name <> "IDOperater" Then
                ' True is boxed into an Object for SetValue, which calls the property's setter.
                ' That setter, not a direct field write, raises the event. On an instance that is
                ' already all True, the events still fire, one per property.
                prop.SetValue(Me, True, Nothing)
            End If
        Next
    End Function
    ''' <summary>
    ''' Public, so code outside the class can force a refresh of one row by passing its property
    ''' name. RaiseEvent does nothing when no handler is attached. Handlers run synchronously on the
    ''' thread that set the property, so a bound Windows Forms control is updated from that thread.
    ''' </summary>
    Public Sub NotifyPropertyChanged(info As String)
        ' Me is passed as the sender, so a handler attached to several OperaterOpcije instances
        ' can tell which one changed. The event args carry only the name, not the old or new
        ' value, so a handler must read the property to learn it.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    ''' <summary>
    ''' A grid or a binding source subscribes to this event to keep its rows in step with the flags.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
