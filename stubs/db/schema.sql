SET client_min_messages = warning;
-- Stand-in for the host's SQL Server database, on PostgreSQL: the tables and columns the
-- add-ins' SQL names (IDs as serial, most other columns as text so the given literals fit),
-- the Settings table, the per-user settings DBLoad/DBSave keep, and the two SQL Server
-- features the given SQL uses: + on text and isnull().
DROP SCHEMA IF EXISTS public CASCADE;
CREATE SCHEMA public;

CREATE FUNCTION text_plus(text, text) RETURNS text AS 'SELECT $1 || $2' LANGUAGE sql IMMUTABLE STRICT;
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = text_plus);
CREATE FUNCTION isnull(text, text) RETURNS text AS 'SELECT coalesce($1, $2)' LANGUAGE sql IMMUTABLE;

CREATE TABLE Settings (Application text, Name text, Data text);
CREATE TABLE UserSettings (UserID integer, Application text, SettingKey text, Name text, Value text);

CREATE TABLE Profiles (ProfileID serial PRIMARY KEY, ProfileNumber text, FirstName text, ProfileType integer,
    InterfaceCode text, PhoneNumber1 text);
CREATE TABLE Addresses (AddressID serial PRIMARY KEY, ProfileID integer, Address text, City text, State text,
    PostalCode text, Country text);
CREATE TABLE VendorDetails (ProfileNumber text, ProductCode text, CommissionPct text);
CREATE TABLE PassengerDetails (ProfileID integer, BirthDate date, RelationShip text, FlightClass text, FlightSeat text,
    FlightMeal text, CarType text, HotelNotes text, Smoking text);
CREATE TABLE MarketingCodes (CodeID integer, Category text, Description text);
CREATE TABLE ClientCodes (ProfileID integer, CodeID integer);

CREATE TABLE IfInvoices (InvoiceID serial PRIMARY KEY, InvoiceNumber text, BranchNumber text, IataNumber text,
    ProfileNumber text, ProfileName text, ProfileAddress text, BookingDate text, InvoiceDate text, Description text,
    BookingAgentNumber text, TicketingAgentNumber text, OSAgentNumber1 text, OSAgentNumber2 text, RecordLocator text,
    ProfilePhoneNumber text, PostNow text, TransactionType text, Record text, Division text, Refresh text);
CREATE TABLE IfInvoiceDetails (InvoiceDetailID serial PRIMARY KEY, InvoiceID integer, TransactionDate text,
    CurrencyCode text, PassengerName text, TicketNumber text, GrossAmount text, TravelDate text,
    NumberOfPassengers text, TransactionType text, PostingMonth text, SubmitTo text, ProductCode text, ETicket text,
    Exchange text, ADM text, PublishedFare text, VendorNumber text, VatCode text, SellingFare text, tax1 text,
    tax3 text, tax4 text, VendorName text, CommissionAmount text, VatOnCommission text, ReturnDate text);
CREATE TABLE IfSegments (SegmentID serial PRIMARY KEY, InvoiceDetailID integer, DepartureCityCode text,
    DepartureInfo text, ArrivalCityCode text, ArrivalInfo text, AirlineCode text, FlightNumber text, FareBasis text);
CREATE TABLE IfPayments (PaymentID serial PRIMARY KEY, InvoiceDetailID integer, FormOfPayment text,
    AccountNumber text, BankNumber text, Reference text, ExpirationDate text, Amount text, CurrencyCode text);

CREATE TABLE Reservations (ReservationID serial PRIMARY KEY, VendorNumber text, VendorAddress text, VendorPhone text,
    VendorName text, ReservationDate text, TicketNumber text, RecordLocator text, Remarks text, PublishedFare text,
    SellingFare text, ReferenceFare text, Lowfare text, Tax1 text, CommissionAmount text, VATonCommission text,
    Tax3 text, FromDate text, ToDate text, NumberOfDays text, NumberOfPassengers text, Status text, eTripID text,
    Ranking text, SubmitTo text, ProductCode text, FareType text, CurrencyCode text, VatCode text);
CREATE TABLE ReservationDetails (ReservationDetailID serial PRIMARY KEY, ReservationID text, VendorNumber text,
    VendorAddress text, VendorPhone text, VendorName text, VendorFax text, TravelType text, FromDateTime text,
    ToDateTime text, NumberOfItems text, BaseFare text, Taxes text, CommissionAmount text, eTripID text, Ranking text,
    Smoking text, Description text, VendorCode text, FromCityCode text, FromCityName text, ToCityCode text,
    ToCityName text, Remarks text, PrivateRemarks text, ShipName text, ShipDeck text, Category text,
    CabinNumber text, DiningPreference text);
CREATE TABLE ReservationSegments (ReservationSegmentID serial PRIMARY KEY, ReservationID text,
    ReservationDetailID text, FlightNumber text, DepartureCityCode text, ArrivalCityCode text, DepartureInfo text,
    ArrivalInfo text);
CREATE TABLE eTripPassengers (eTripPassengerID serial PRIMARY KEY, PassengerName text, eTripID integer,
    PassengerType text, ProfileID text);
CREATE TABLE ReservationPassengers (ReservationID text, BookingPassengerID text);
