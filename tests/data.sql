-- The tests' own rows.
insert into scheduler_interfaces values (1, 'key-1', 'secret-1');
insert into scheduler_interfaces values (2, 'key-2', 'secret-2');

insert into patient values (1, 'Ann', 'Baker', 'C', '1980-04-12 00:00:00', 'F', '2026-01-02 09:30:00',
    '(555) 201-0001', '(___) ___-____', '12', '', '(555) 301-0001', 'ann@example.com', 'Active');
insert into patient values (2, 'Bob', 'Cole', '', '1975-09-30 00:00:00', 'M', '2026-01-03 14:00:00',
    '', '', '', '', '', '', 'InActive');

insert into offices values (1, 'North', '1 Main St', 'Suite 2', 'Springfield', 'IL', '62701', '(555) 100-0001', '');
insert into offices values (2, 'South', '9 Oak Ave', '', 'Springfield', 'IL', '62704', '(555) 100-0002', '(555) 100-0003');

insert into providers values (1, 'Carol', 'Diaz', '(555) 400-0001', '');
insert into providers values (2, 'Dan', 'Evans', '(555) 400-0002', '(555) 400-0003');

insert into cases values (1, 1);
insert into cases values (2, 2);

insert into appointment_status values (1, 'Confirmed');
insert into appointment_status values (2, 'Arrived');

insert into appointments values (1, 1, 1, 1, 1, '2026-03-02 09:00:00', '2026-03-02 09:45:00', '2026-02-01 10:00:00', '2026-02-01 10:00:00', null);
insert into appointments values (2, 2, 2, 2, 2, '2026-03-03 13:30:00', '2026-03-03 14:00:00', '2026-02-02 11:00:00', '2026-02-05 08:00:00', null);
insert into appointments values (3, 1, 2, 2, null, '2026-03-04 10:00:00', '2026-03-04 10:30:00', '2026-02-03 12:00:00', '2026-02-01 08:00:00', null);
insert into appointments values (4, 2, 1, 1, 1, '2026-05-01 08:00:00', '2026-05-01 08:15:00', '2026-02-03 12:00:00', '2026-01-01 08:00:00', null);
insert into appointments_removed values (5, 1, 2, 2, 1, '2026-03-05 10:00:00', '2026-03-05 10:30:00', '2026-02-03 12:00:00', '2026-02-06 09:00:00');
insert into appointments_removed values (6, 1, 2, 2, 1, '2026-03-06 10:00:00', '2026-03-06 10:30:00', '2026-02-03 12:00:00', '2026-01-06 09:00:00');

insert into scheduler_tasks values (1, 100, 'reminder', 'Reminder', 2, 'Call Ann', '2026-02-01 08:00:00', 'patient_id', '1', '2026-02-01 08:00:00', 'Pending');
insert into scheduler_tasks values (2, 101, 'reminder', 'Reminder', 2, 'Call Bob', '2026-02-01 08:00:00', 'patient_id', '2', '2026-02-10 08:00:00', 'Completed');
insert into scheduler_tasks values (7, 102, 'followup', 'Follow up', 1, 'Book', '2025-12-01 08:00:00', 'appointment_id', '4', '2025-12-01 08:00:00', 'Pending');
