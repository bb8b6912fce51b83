-- The rows the add-ins read for the sample profile (stubs/Host/profile.xml) and the stand-in pages.

-- AirCanada's logon form and its four fields (AC3).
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
