-- The rows the add-ins read for the sample profile (stubs/Host/profile.xml) and the stand-in pages.

-- AirCanada's logon form and its four fields.
INSERT INTO Settings (Application, Name, Data) VALUES
    ('AirCanada.Addin.LoginForm', 'FormName', 'logonForm'),
    ('AirCanada.Addin.logonForm', 'IATAField', 'iataNumber'),
    ('AirCanada.Addin.logonForm', 'AgencyField', 'agencyId'),
    ('AirCanada.Addin.logonForm', 'AgentField', 'agentId'),
    ('AirCanada.Addin.logonForm', 'PasswordField', 'password');

-- The sample profile's passengers: birth dates, preferences and gender.
INSERT INTO PassengerDetails (ProfileID, BirthDate, RelationShip, FlightClass, FlightSeat, FlightMeal, CarType, HotelNotes, Smoking) VALUES
    (101, '1970-01-05', 'Self', '1', '2', '4', '3', 'Quiet room', '0'),
    (102, '1972-06-20', 'Spouse', '3', '1', '10', '', '', '1');
INSERT INTO MarketingCodes (CodeID, Category, Description) VALUES (1, 'gender', 'MALE'), (2, 'gender', 'FEMALE');
INSERT INTO ClientCodes (ProfileID, CodeID) VALUES (101, 1);

-- Vendor profiles the RESCARD imports find by the booking's VENDORCODE (TorsaLix, PriteVel, Pelririo).
INSERT INTO Profiles (ProfileID, ProfileNumber, FirstName, ProfileType, InterfaceCode, PhoneNumber1) VALUES
    (901, 'V901', 'TorsaLix Vacations', 2, 'TLXV', '800-555-0901'),
    (902, 'V902', 'PriteVel Tours', 2, 'PRTV', '800-555-0902'),
    (903, 'V903', 'Pelririo Vacations', 2, 'PELR', '800-555-0903');
INSERT INTO Addresses (ProfileID, Address, City, State, PostalCode, Country) VALUES
    (901, '10 Bay St', 'Toronto', 'ON', 'M5J 2R8', 'Canada'),
    (902, '20 King St', 'Montreal', 'QC', 'H3B 1A1', 'Canada'),
    (903, '30 Queen St', 'Ottawa', 'ON', 'K1P 5G3', 'Canada');

-- AirCanada's import: the host's invoice and the vendor profile "Air Canada Web".
INSERT INTO IfInvoices (InvoiceID, InvoiceNumber, Refresh) VALUES (1, 'INV1', '0');
INSERT INTO Profiles (ProfileID, ProfileNumber, FirstName, ProfileType) VALUES (904, 'V904', 'Air Canada Web', 2);
INSERT INTO VendorDetails (ProfileNumber, ProductCode, CommissionPct) VALUES ('V904', '1', '9');
